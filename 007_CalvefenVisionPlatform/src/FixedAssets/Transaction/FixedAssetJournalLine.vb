Imports Csla
Imports RuleArgs = Csla.Validation.RuleArgs
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation

Namespace FixedAssets.Transaction

    ''' <summary>
    ''' Represents one line of a fixed asset journal: the asset and depreciation book it affects,
    ''' the posting method, a debit or credit amount, and optional general ledger take-up to a
    ''' chosen account. Validation rules check the line against its asset's book and against sibling
    ''' lines in the parent FixedAssetJournalLineList. Several rules also reset dependent fields
    ''' (book, take-up, account, the unused amount side), but not while running in the fetch rule
    ''' state. At posting time AddGeneralLedgerPostings and ExtraDisposalRecords turn the line into
    ''' ledger and asset postings, valuing a disposal from stored book figures plus other lines in
    ''' the same list. Persistence uses stored procedures, with one merge procedure for both insert
    ''' and update. Once the root journal reports itself processed, every property is read-only and
    ''' every custom rule passes.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class FixedAssetJournalLine
        Inherits CalvefenGeneralBusinessBase(Of FixedAssetJournalLine)
        Implements IFixedAssetJournalTransactionLine
        Implements IProcessable
        Implements ICloneAsNew

#Region " Properties & Methods "

#Region " Properties "

#Region " Base "

        ''' <summary>
        ''' Holds a temporary identifier from GetNextId on creation, replaced by the database
        ''' identifier after the first save; sibling-line rules compare Ids to exclude the line
        ''' itself, so two lines sharing an Id would ignore each other.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(x) x.Id)
        ''' <summary>
        ''' Integer containing the identifier of the journal line.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Integer containing the line no of the journal line.
        ''' </summary>
        Public ReadOnly Property LineNo As Integer
            Get

                ' Line number is the 1-based position in the owning list, so it changes whenever
                ' lines are inserted, removed or reordered; it is not stored on the object and is
                ' written as @LineNo on every save.
                If TypeOf Parent Is FixedAssetJournalLineList Then

                    ' For example the third line in the list has IndexOf 2 and reports 3.
                    Return CType(Parent, FixedAssetJournalLineList).IndexOf(Me) + 1

                Else

                    ' A line that is detached, or owned by another collection type, reports 0.
                    Return 0

                End If

            End Get
        End Property

#End Region

#Region " Individual "

        ''' <summary>
        ''' Project is writable only when the root journal's defaults keep projects at line level
        ''' (see CanWriteProperty), and ProjectRequired enforces it when projects are forced.
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(x) x.Project)
        ''' <summary>
        ''' Integer containing the identifier of the linked project.
        ''' </summary>
        Public Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to the system date in Child_Create and CloneAsNew; changing GeneralLedgerTakeUp
        ''' or the posting method rechecks the rules on this date.
        ''' </summary>
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(x) x.TransactionDate)
        ''' <summary>
        ''' Date containing the transaction date for the journal line.
        ''' </summary>
        Public Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Description)
        ''' <summary>
        ''' String containing the description of the journal line.
        ''' </summary>
        <Required(), StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Book identifier; ValidateFixedAsset fills it with the asset's first non-disposed book
        ''' when it is zero or less, and changing it rechecks the fixed asset rules, and the
        ''' reverse.
        ''' </summary>
        Private Shared ReadOnly _DepreciationBookProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(x) x.DepreciationBook)
        ''' <summary>
        ''' Integer containing the identifier of the depreciation book on the journal line.
        ''' </summary>
        <Required()>
        Public Property DepreciationBook As Integer
            Get
                Return GetProperty(_DepreciationBookProperty)
            End Get
            Set(value As Integer)
                SetProperty(_DepreciationBookProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only one of Debit and Credit is meant to hold a value: SingleValueOnly zeroes the other
        ''' side, and ValidatePostingMethod clears the side the posting method does not use.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.Debit)
        ''' <summary>
        ''' Decimal containing the debit value of the journal line.
        ''' </summary>
        <PositiveRange()>
        Public Property Debit As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
            Set(value As Decimal)
                ' Rounds to the decimals of the user's currency with midpoints away from zero,
                ' e.g. with 2 decimals 10.125 becomes 10.13 and -10.125 becomes -10.13; values
                ' loaded by OnFetch or LoadProperty skip this rounding.
                SetProperty(_DebitProperty, Decimal.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.Credit)
        ''' <summary>
        ''' Decimal containing the credit value of the journal line.
        ''' </summary>
        <PositiveRange()>
        Public Property Credit As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
            Set(value As Decimal)
                ' Same rounding as Debit; for Depreciation and WriteDown lines ValidAmount caps
                ' this value by the book's remaining depreciable amount.
                SetProperty(_CreditProperty, Decimal.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Changing the asset rechecks the depreciation book rules, and ValidateFixedAsset reloads
        ''' FixedAssetDetails each time it runs.
        ''' </summary>
        Private Shared ReadOnly _FixedAssetProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(x) x.FixedAsset)
        ''' <summary>
        ''' Integer containing the identifier of the fixed asset for this journal line.
        ''' </summary>
        <Required()>
        Public Property FixedAsset As Integer
            Get
                Return GetProperty(_FixedAssetProperty)
            End Get
            Set(value As Integer)
                SetProperty(_FixedAssetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account receives the offsetting ledger posting for Acquisition, Appreciation and
        ''' WriteDown lines; rules force it to 0 whenever take-up is off or the method is
        ''' Depreciation or Disposal.
        ''' </summary>
        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(x) x.Account)
        ''' <summary>
        ''' Integer containing the identifier of the associated account.
        ''' </summary>
        Public Property Account As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Reference goes onto the posting to the chosen account and onto every FAPosting produced
        ''' by ExtraDisposalRecords.
        ''' </summary>
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Reference)
        ''' <summary>
        ''' String containing the reference to use on the journal and taken up postings.
        ''' </summary>
        <StringLength(25), Required()>
        Public Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Posting method decides which amount side is editable, which validations apply and which
        ''' postings AddGeneralLedgerPostings produces; GainLoss is rejected on journal lines
        ''' because those records are generated by ExtraDisposalRecords.
        ''' </summary>
        Private Shared ReadOnly _PostingMethodProperty As PropertyInfo(Of FixedAssetPostingMethod) = RegisterProperty(Of FixedAssetPostingMethod)(Function(x) x.PostingMethod)
        ''' <summary>
        ''' Enumeration containing the posting method to be used when auto posting.
        ''' </summary>
        Public Property PostingMethod As FixedAssetPostingMethod
            Get
                Return GetProperty(_PostingMethodProperty)
            End Get
            Set(value As FixedAssetPostingMethod)
                SetProperty(_PostingMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When analysis codes are kept per line, ValidateFixedAsset copies the asset's own
        ''' analysis code into this field through the setter, replacing any earlier choice.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(x) x.AnalysisCode)
        ''' <summary>
        ''' Integer containing the identifier of the assocaited analysis code.
        ''' </summary>
        Public Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts True for new lines, then ValidateDepreciationBook sets it to the book's
        ''' CompanyBook flag outside the fetch state; ledger postings are produced only when both
        ''' this and CompanyBook are True.
        ''' </summary>
        Private Shared ReadOnly _GeneralLedgerTakeUpProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.GeneralLedgerTakeUp)
        ''' <summary>
        ''' Boolean value indicating whether to take the transaction up into the general ledger.
        ''' </summary>
        Public Property GeneralLedgerTakeUp As Boolean
            Get
                Return GetProperty(_GeneralLedgerTakeUpProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_GeneralLedgerTakeUpProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Cached details of the asset, lazily loaded here but also replaced each time
        ''' ValidateFixedAsset runs, so after FixedAsset changes the cache follows the new asset
        ''' once rules have run.
        ''' </summary>
        Private Shared ReadOnly _FixedAssetDetailsProperty As PropertyInfo(Of FixedAssetDetailInfo) = RegisterProperty(Of FixedAssetDetailInfo)(Function(x) x.FixedAssetDetails)
        ''' <summary>
        ''' <see cref="FixedAssetDetailInfo"/> object containing details of the associated fixed asset.
        ''' </summary>
        Public ReadOnly Property FixedAssetDetails As FixedAssetDetailInfo
            Get
                ' FieldExists guards the lookup so the details are fetched once until a rule
                ' reloads them.
                If Not FieldManager.FieldExists(_FixedAssetDetailsProperty) Then LoadProperty(_FixedAssetDetailsProperty, FixedAssetDetailInfo.GetObject(Me.FixedAsset))
                Return GetProperty(_FixedAssetDetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationBookDetailsProperty As PropertyInfo(Of DepreciationBookDetailInfo) = RegisterProperty(Of DepreciationBookDetailInfo)(Function(x) x.DepreciationBookDetails)
        ''' <summary>
        ''' <see cref="DepreciationBookDetailInfo"/> object containing details of the associated depreciation book.
        ''' </summary>
        Public ReadOnly Property DepreciationBookDetails As DepreciationBookDetailInfo
            Get
                ' Same lazy pattern as FixedAssetDetails; ValidateDepreciationBook reloads it
                ' whenever the book rules run.
                If Not FieldManager.FieldExists(_DepreciationBookDetailsProperty) Then LoadProperty(_DepreciationBookDetailsProperty, DepreciationBookDetailInfo.GetObject(Me.DepreciationBook))
                Return GetProperty(_DepreciationBookDetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountDetailsProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(x) x.AccountDetails)
        ''' <summary>
        ''' <see cref="AccountDetailInfo"/> object containing details of the associated account.
        ''' </summary>
        Public ReadOnly Property AccountDetails As AccountDetailInfo
            Get
                ' ValidateAccount reloads this on each account check, including for account 0 when
                ' take-up is off.
                If Not FieldManager.FieldExists(_AccountDetailsProperty) Then LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(Me.Account))
                Return GetProperty(_AccountDetailsProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Methods "

        Private ReadOnly Property RootParent As IFixedAssetJournalTransaction
            Get
                ' Walks through the owning list to the journal and returns Nothing for a detached
                ' line, which makes IsProcessed and IsProcessable False; AddGeneralLedgerPostings
                ' and ExtraDisposalRecords read RootParent directly, so they expect the line to
                ' belong to a journal.
                Return TryCast(Parent, FixedAssetJournalLineList)?.RootParent
            End Get
        End Property

        ''' <summary>
        ''' Used to update any validation rules and field states that are based on other items once the line has been fetched in it's entirty.
        ''' </summary>
        Friend Sub RunLineValidationRefreshRules()

            ' Runs every rule in the fetch state, where ValidateFixedAsset,
            ' ValidateDepreciationBook and ValidatePostingMethod skip the branches that overwrite
            ' book, analysis code, take-up, account and amounts, so loaded data is checked without
            ' being changed; several rules read sibling lines, so all lines need to be loaded
            ' first.
            CheckRules(ValidationRuleState.OnFetch)

        End Sub
        ''' <summary>
        ''' Adds the required postings to the line into the provided lists.
        ''' </summary>
        ''' <param name="AutoPostings">List to add the auto postings to.</param>
        ''' <param name="Postings">List to add the linked postings to.</param>
        Friend Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))

            ' Non-company books and lines without take-up produce no ledger postings;
            ' control-account postings go to AutoPostings and postings to the chosen account go to
            ' Postings.
            If DepreciationBookDetails.CompanyBook AndAlso GeneralLedgerTakeUp Then

                ' Within each pair below, the two amount arguments are swapped between the
                ' control-account posting and the other posting, so the pair offsets; an
                ' acquisition with Debit 1000 gives the acquisition control (1000, 0) and the
                ' chosen account (0, 1000).
                Select Case PostingMethod

                    Case FixedAssetPostingMethod.Acquisition

                        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.AcquisitionControl.Id, Debit, Credit, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))
                        Postings.Add(GLPosting.NewObject(Account, Credit, Debit, Description, Reference, RootParent.TransactionNumber, TransactionDate, RootParent.TransactionType, Project))

                    Case FixedAssetPostingMethod.Appreciation

                        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.AcquisitionControl.Id, Debit, Credit, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))
                        Postings.Add(GLPosting.NewObject(Account, Credit, Debit, Description, Reference, RootParent.TransactionNumber, TransactionDate, RootParent.TransactionType, Project))

                    Case FixedAssetPostingMethod.Depreciation

                        ' Depreciation never uses the chosen account: a Credit of 200 gives the
                        ' accumulated depreciation control (0, 200) and the depreciation control
                        ' (200, 0).
                        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.AccumulatedDepreciationControl.Id, Debit, Credit, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))
                        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.DepreciationControl.Id, Credit, Debit, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))

                    Case FixedAssetPostingMethod.Disposal

                        ' Each figure sums over the whole sibling list, so each is computed once
                        ' and reused by every posting below.
                        Dim DepreciationOnDisposal = Me.DepreciationOnDisposal
                        Dim AccumDepreciation = Me.AccumulatedDepreciation
                        Dim AcquisitionCost = Me.AcquisitionCost

                        ' Depreciation still to be taken up at disposal is posted first, and is
                        ' skipped when it is zero.
                        If DepreciationOnDisposal <> 0 Then

                            AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.DepreciationControl.Id, DepreciationOnDisposal, 0, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))

                        End If

                        ' The disposal control takes the line's amounts, the acquisition control
                        ' is relieved of the acquisition cost and the accumulated depreciation
                        ' control is relieved of the accumulated depreciation.
                        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.DisposalControl.Id, Credit, Debit, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))
                        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.AcquisitionControl.Id, 0, AcquisitionCost, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))
                        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.AccumulatedDepreciationControl.Id, AccumDepreciation, 0, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))

                        ' The balance is Credit - AcquisitionCost + AccumDepreciation - Debit +
                        ' DepreciationOnDisposal; with Credit 500, cost 1000, accumulated 400,
                        ' Debit 0 and 50 still to depreciate it is -50, a loss. A positive result
                        ' is a gain, and exactly zero adds no posting.
                        If (Credit - AcquisitionCost + AccumDepreciation - Debit + DepreciationOnDisposal) > 0 Then

                            AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.GainOnDisposalControl.Id, 0, (Credit - AcquisitionCost + AccumDepreciation - Debit + DepreciationOnDisposal), "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))

                        ElseIf (Credit - AcquisitionCost + AccumDepreciation - Debit + DepreciationOnDisposal) < 0 Then

                            ' The loss is negated so a positive amount goes in the first amount
                            ' argument; in both branches the first and second amount arguments of
                            ' all disposal postings total the same, e.g. 50+500+400+50 = 0+1000
                            ' for the example above.
                            AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.LossOnDisposalControl.Id, -(Credit - AcquisitionCost + AccumDepreciation - Debit + DepreciationOnDisposal), 0, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))

                        End If

                    Case FixedAssetPostingMethod.WriteDown

                        ' WriteDown uses the Acquisition pattern, but CanWriteProperty opens only
                        ' Credit for it, so the control account normally gets the credit side and
                        ' the chosen account the debit side.
                        AutoPostings.Add(GLPosting.NewObject(FixedAssetDetails.Group.AcquisitionControl.Id, Debit, Credit, "AUTOPOSTING", RootParent.TransactionNumber, "", TransactionDate, RootParent.TransactionType, Project))
                        Postings.Add(GLPosting.NewObject(Account, Credit, Debit, Description, Reference, RootParent.TransactionNumber, TransactionDate, RootParent.TransactionType, Project))

                End Select

            End If

        End Sub

        ''' <summary>
        ''' Returns the extra fixed asset records needed for a disposal line: the depreciation still to be taken up and the gain or loss on disposal.
        ''' </summary>
        Friend Function ExtraDisposalRecords() As List(Of FAPosting)

            ' Returns an empty list for any posting method other than Disposal.
            Dim Postings As New List(Of FAPosting)

            Dim DepreciationOnDisposal = Me.DepreciationOnDisposal
            Dim AccumDepreciation = Me.AccumulatedDepreciation
            Dim AcquisitionCost = Me.AcquisitionCost

            ' Records the depreciation still to be taken up as a Depreciation posting for the same
            ' asset and book, tagged with this line's Id.
            If Me.PostingMethod = FixedAssetPostingMethod.Disposal AndAlso DepreciationOnDisposal <> 0 Then
                Postings.Add(FAPosting.NewObject(Me.FixedAsset, Me.DepreciationBook, FixedAssetPostingMethod.Depreciation, 0, DepreciationOnDisposal, Description, RootParent.TransactionNumber, Reference, TransactionDate, Id, RootParent.TransactionType))
            End If

            ' Uses the same gain or loss balance as AddGeneralLedgerPostings; a gain fills the
            ' first amount argument and a loss, negated to positive, the second, so the -50
            ' example gives (0, 50); a zero balance adds nothing.
            If Me.PostingMethod = FixedAssetPostingMethod.Disposal AndAlso (Credit - AcquisitionCost + AccumDepreciation - Debit + DepreciationOnDisposal) > 0 Then

                Postings.Add(FAPosting.NewObject(Me.FixedAsset, Me.DepreciationBook, FixedAssetPostingMethod.GainLoss, Credit - AcquisitionCost + AccumDepreciation - Debit + DepreciationOnDisposal, 0, Description, RootParent.TransactionNumber, Reference, TransactionDate, Id, RootParent.TransactionType))

            ElseIf Me.PostingMethod = FixedAssetPostingMethod.Disposal AndAlso (Credit - AcquisitionCost + AccumDepreciation - Debit + DepreciationOnDisposal) < 0 Then

                Postings.Add(FAPosting.NewObject(Me.FixedAsset, Me.DepreciationBook, FixedAssetPostingMethod.GainLoss, 0, -(Credit - AcquisitionCost + AccumDepreciation - Debit + DepreciationOnDisposal), Description, RootParent.TransactionNumber, Reference, TransactionDate, Id, RootParent.TransactionType))

            End If

            Return Postings

        End Function

        ''' <summary>
        ''' Returns the accumulated depreciation figure for the encapsulated transaction.
        ''' </summary>
        Friend Function AccumulatedDepreciation() As Decimal

            ' Stored accumulated depreciation of the book (0 if the book is not on the asset) plus
            ' Credit minus Debit of Depreciation lines for the same asset and book in the list;
            ' stored 400 and a sibling depreciation Credit of 100 give 500. A detached line uses
            ' the stored figure only, and sibling dates are not considered.
            Return If(FixedAssetDetails.DepreciationBooks.DepreciationBook(Me.DepreciationBook)?.AccumulatedDepreciation, 0D) + If(TryCast(Parent, FixedAssetJournalLineList)?.Where(Function(obj) obj.FixedAsset = Me.FixedAsset AndAlso obj.DepreciationBook = Me.DepreciationBook AndAlso obj.PostingMethod = FixedAssetPostingMethod.Depreciation).Sum(Function(obj) obj.Credit - obj.Debit), 0D)

        End Function

        ''' <summary>
        ''' Returns the depreciation on disposal figure for the encapsulated transaction.
        ''' </summary>
        Friend Function DepreciationOnDisposal() As Decimal

            ' The book's DepreciationOnDisposal for the transaction date supplies the depreciation
            ' due up to disposal, or 0 if the book is not on the asset.
            Dim DepreciationToDate As Decimal = If(FixedAssetDetails.DepreciationBooks.DepreciationBook(Me.DepreciationBook)?.DepreciationOnDisposal(TransactionDate), 0D)
            Dim MaxToDate As Decimal = 0
            Dim MaxDepreciation As Decimal = If(FixedAssetDetails.DepreciationBooks.DepreciationBook(Me.DepreciationBook)?.MaximumDepreciationAllowed, 0D)
            ' The cap is the book's maximum depreciation allowed plus Debit minus Credit of every
            ' non-disposal sibling line for the same asset and book, so credits on depreciation or
            ' write-down lines lower it and acquisition debits raise it.
            Dim MaxCalc As Decimal = MaxDepreciation + If(TryCast(Parent, FixedAssetJournalLineList)?.Where(Function(obj) obj.FixedAsset = Me.FixedAsset AndAlso obj.DepreciationBook = Me.DepreciationBook AndAlso obj.PostingMethod <> FixedAssetPostingMethod.Disposal).Sum(Function(obj) obj.Debit - obj.Credit), 0D)

            ' Returns the smaller of the two: with 120 due, a maximum of 100 and a sibling
            ' depreciation Credit of 30, the cap is 70 and 70 is returned.
            If DepreciationToDate > MaxCalc Then

                MaxToDate = MaxCalc

            Else

                MaxToDate = DepreciationToDate

            End If

            Return MaxToDate

        End Function

        ''' <summary>
        ''' Returns the acquisition cost value of the fixed asset based on the journals to date.
        ''' </summary>
        Friend Function AcquisitionCost() As Decimal

            ' Stored acquisition cost of the book plus Debit minus Credit of sibling Acquisition,
            ' Appreciation and WriteDown lines for the same asset and book; a stored 0, an
            ' acquisition Debit of 1000 and a write-down Credit of 200 give 800.
            Return If(FixedAssetDetails.DepreciationBooks.DepreciationBook(Me.DepreciationBook)?.AcquisitionCost, 0D) + If(TryCast(Parent, FixedAssetJournalLineList)?.Where(Function(obj) obj.FixedAsset = Me.FixedAsset AndAlso obj.DepreciationBook = Me.DepreciationBook AndAlso (obj.PostingMethod = FixedAssetPostingMethod.Acquisition OrElse obj.PostingMethod = FixedAssetPostingMethod.Appreciation OrElse obj.PostingMethod = FixedAssetPostingMethod.WriteDown)).Sum(Function(obj) obj.Debit - obj.Credit), 0D)

        End Function

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' A processed journal makes every property read-only.
            If IsProcessed Then Return False

            ' Only the amount side matching the posting method is writable: Debit for Acquisition
            ' and Appreciation, Credit for every other method, the same side ValidatePostingMethod
            ' keeps.
            If propertyName.Equals(_DebitProperty.Name) Then

                Return PostingMethod = FixedAssetPostingMethod.Acquisition OrElse PostingMethod = FixedAssetPostingMethod.Appreciation

            ElseIf propertyName.Equals(_CreditProperty.Name) Then

                Return PostingMethod <> FixedAssetPostingMethod.Acquisition AndAlso PostingMethod <> FixedAssetPostingMethod.Appreciation

            ElseIf propertyName.Equals(_GeneralLedgerTakeUpProperty.Name) Then

                ' Take-up is editable only once a valid asset is loaded (Id above 0), on a company
                ' book, while that book has no transaction records; if the book is not on the
                ' asset, the fallback True makes it read-only.
                Return FixedAssetDetails.Id > 0 AndAlso DepreciationBookDetails.CompanyBook AndAlso Not If(FixedAssetDetails.DepreciationBooks.DepreciationBook(Me.DepreciationBook)?.HasTransactionRecords, True)

            ElseIf propertyName.Equals(_AccountProperty.Name) Then

                ' The account is locked when nothing will post to it; otherwise the base class
                ' decides.
                If Not GeneralLedgerTakeUp OrElse PostingMethod = FixedAssetPostingMethod.Depreciation OrElse PostingMethod = FixedAssetPostingMethod.Disposal Then

                    Return False

                End If

            ElseIf propertyName.Equals(_ProjectProperty.Name) Then

                ' Project and analysis code are editable only when the root journal's defaults
                ' keep them by line; a detached line gives Nothing, which the If turns into False.
                Return If(TryCast(Parent, FixedAssetJournalLineList)?.RootParent.Defaults.FA.JournalProjectLevel = TransactionLevelMethod.ByLine, False)

            ElseIf propertyName.Equals(_AnalysisCodeProperty.Name) Then

                Return If(TryCast(Parent, FixedAssetJournalLineList)?.RootParent.Defaults.FA.JournalAnalysisCodeLevel = TransactionLevelMethod.ByLine, False)

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Overrides base version to link the validation rules to the properties.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            ' Priority 0 rules on a property run before its priority 1 rules.
            MyBase.AddBusinessRules()

            ' SingleValueOnly runs first so an amount entered on one side clears the other before
            ' ValidAmount checks it.
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf SingleValueOnly, _DebitProperty, 0)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf SingleValueOnly, _CreditProperty, 0)

            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf ValidAmount, _DebitProperty, 1)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf ValidAmount, _CreditProperty, 1)

            ' ValidTransactionDate adds asset and book date checks alongside the common turnover
            ' year rule.
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf ValidateFixedAsset, _FixedAssetProperty, 0)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf ValidateDepreciationBook, _DepreciationBookProperty, 0)
            ' ProjectRequired already calls CommonRules.ValidProject when no required project is
            ' missing, and the priority 1 ValidProject rule runs it again.
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf ProjectRequired, _ProjectProperty)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf ValidateAccount, _AccountProperty, 0)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf ValidatePostingMethod, _PostingMethodProperty)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf CommonRules.ValidProject, _ProjectProperty, 1)
            ValidationRules.AddRule(Of FixedAssetJournalLine)(AddressOf CommonRules.ValidFixedAssetAnalysisCode, _AnalysisCodeProperty, 1)

            ' Debit and Credit recheck each other, so clearing one side revalidates the other.
            ValidationRules.AddDependentProperty(_DebitProperty, _CreditProperty)
            ValidationRules.AddDependentProperty(_CreditProperty, _DebitProperty)
            ' FixedAsset and DepreciationBook recheck each other, because a book is valid only
            ' when it is defined against the asset.
            ValidationRules.AddDependentProperty(_FixedAssetProperty, _DepreciationBookProperty)

            ' A new posting method changes which amount side is used, the ValidAmount limits and
            ' whether the asset may take that method.
            ValidationRules.AddDependentProperty(_PostingMethodProperty, _CreditProperty)
            ValidationRules.AddDependentProperty(_PostingMethodProperty, _DebitProperty)
            ValidationRules.AddDependentProperty(_PostingMethodProperty, _FixedAssetProperty)

            ValidationRules.AddDependentProperty(_DepreciationBookProperty, _FixedAssetProperty)

            ' Toggling take-up revalidates the account, which ValidateAccount clears when take-up
            ' is off, and the date, which needs the common date rule only under take-up.
            ValidationRules.AddDependentProperty(_GeneralLedgerTakeUpProperty, _AccountProperty)
            ValidationRules.AddDependentProperty(_GeneralLedgerTakeUpProperty, _TransactionDateProperty)

        End Sub

#Region " Validation Rules "

        ''' <summary>
        ''' Validates that the transaction date is not before any other journal lines for this fixed asset and depreciation book and that there is not disposal line already which has it after it.
        ''' </summary>
        Private Shared Function ValidTransactionDate(ByVal target As FixedAssetJournalLine, ByVal e As RuleArgs) As Boolean

            ' Processed journals skip this check, as every custom rule below does.
            If target.IsProcessed Then Return True

            ' With take-up on, the common ledger date rule must pass first.
            If target.GeneralLedgerTakeUp AndAlso Not CommonRules.ValidTransactionDate(target, e) Then Return False

            Dim DBD = target.FixedAssetDetails.DepreciationBooks.DepreciationBook(target.DepreciationBook)

            ' A book not on the asset is reported by ValidateDepreciationBook, so the date is
            ' accepted here.
            If DBD Is Nothing Then Return True

            Dim Lines = TryCast(target.Parent, FixedAssetJournalLineList)

            ' Acquisition and disposal dates come from the stored book when present, otherwise
            ' from the first other line in the list that acquires or disposes of the same asset
            ' and book.
            Dim AcquisitionDate = If(Not DBD.AcquisitionDate.HasValue AndAlso Lines IsNot Nothing, Lines.FirstOrDefault(Function(obj) obj.Id <> target.Id AndAlso obj.FixedAsset = target.FixedAsset AndAlso obj.DepreciationBook = target.DepreciationBook AndAlso obj.PostingMethod = FixedAssetPostingMethod.Acquisition)?.TransactionDate, DBD.AcquisitionDate)
            Dim DisposalDate = If(Not DBD.DisposalDate.HasValue AndAlso Lines IsNot Nothing, Lines.FirstOrDefault(Function(obj) obj.Id <> target.Id AndAlso obj.FixedAsset = target.FixedAsset AndAlso obj.DepreciationBook = target.DepreciationBook AndAlso obj.PostingMethod = FixedAssetPostingMethod.Disposal)?.TransactionDate, DBD.DisposalDate)

            ' Any line other than the acquisition must not be dated before the acquisition.
            If target.PostingMethod <> FixedAssetPostingMethod.Acquisition AndAlso AcquisitionDate.HasValue AndAlso AcquisitionDate.Value > target.TransactionDate Then

                e.Description = $"The fixed asset depreciation book transaction date is before the acquisition date: {AcquisitionDate.Value:d}"
                Return False

            ElseIf target.PostingMethod <> FixedAssetPostingMethod.Disposal AndAlso DisposalDate.HasValue AndAlso DisposalDate.Value < target.TransactionDate Then

                ' Any line other than the disposal must not be dated after the disposal.
                e.Description = $"The fixed asset depreciation book transaction date is after the dispaosal date: {DisposalDate.Value:d}"
                Return False

            ElseIf target.PostingMethod = FixedAssetPostingMethod.Disposal AndAlso DBD.StandardDepreciationRequiredOnDisposal(target.TransactionDate) Then

                ' A disposal is refused while the book still needs standard depreciation up to its
                ' date.
                e.Description = "The fixed asset depreciation book has outstanding depreciation, you need to finish outstanding depreciation for the depreciation run"
                Return False

            ElseIf target.PostingMethod = FixedAssetPostingMethod.Disposal AndAlso DBD.HasTransactionRecordsAfterDate(target.TransactionDate) Then

                ' A disposal must be the last transaction on the book.
                e.Description = "The fixed asset depreciation book has transactions after the transaction date and a disposal must be done on or after the last transaction date"
                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Makes sure that when a value is added for one it is removed from the other.
        ''' </summary>
        Private Shared Function SingleValueOnly(ByVal target As FixedAssetJournalLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' Clears the other side only when both are nonzero; with Debit 100, entering a Credit
            ' of 40 sets Debit to 0. LoadProperty avoids the other setter, so that property's
            ' rules are then run explicitly. The rule itself never fails.
            If e.PropertyName = _CreditProperty.Name AndAlso target.Credit <> 0 AndAlso target.Debit <> 0 Then

                target.LoadProperty(_DebitProperty, CDec(0))
                target.CheckRules(_DebitProperty)

            ElseIf e.PropertyName = _DebitProperty.Name AndAlso target.Debit <> 0 AndAlso target.Credit <> 0 Then

                target.LoadProperty(_CreditProperty, CDec(0))
                target.CheckRules(_CreditProperty)

            End If

            Return True

        End Function

        ''' <summary>
        ''' Validates that values are correct for the value ad the posting method being used on the line.
        ''' </summary>
        Private Shared Function ValidAmount(ByVal target As FixedAssetJournalLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' DBD is the asset's entry for the line's book; when the book is not on the asset the
            ' amount cannot be checked and is accepted.
            Dim DBD = target.FixedAssetDetails.DepreciationBooks.DepreciationBook(target.DepreciationBook)

            If DBD Is Nothing Then Return True

            ' For Depreciation and WriteDown credits the limit is the book's maximum depreciation
            ' allowed plus Debit minus Credit of other lines for the same asset and book dated on
            ' or before this line.
            If e.PropertyName.Equals(_CreditProperty.Name) AndAlso (target.PostingMethod = FixedAssetPostingMethod.Depreciation Or target.PostingMethod = FixedAssetPostingMethod.WriteDown) Then

                Dim Depreciated = TryCast(target.Parent, FixedAssetJournalLineList)?.Where(Function(obj) obj.Id <> target.Id AndAlso obj.FixedAsset = target.FixedAsset AndAlso obj.DepreciationBook = target.DepreciationBook AndAlso obj.TransactionDate <= target.TransactionDate).Sum(Function(obj) obj.Debit - obj.Credit)
                e.Description = "Cannot reduce the value of the fixed asset for the depreciation book lower than it's net value"

                ' A maximum of 1000 and an earlier sibling Credit of 300 leave 700, so a Credit of
                ' 800 fails; a detached line has no sum and uses the maximum alone.
                Return (DBD.MaximumDepreciationAllowed + Depreciated.GetValueOrDefault()) >= target.Credit

            ElseIf e.PropertyName.Equals(_DebitProperty.Name) AndAlso target.PostingMethod = FixedAssetPostingMethod.Acquisition Then

                e.Description = "Cannot have an acquisition value for the fixed asset for the depreciation book lower than it's salvage value"
                ' An acquisition debit must be at least the book's salvage value; equal is
                ' allowed.
                Return DBD.SalvageValue <= target.Debit

            End If

            Return True

        End Function

        ''' <summary>
        ''' Validates that the fixed asset exists and is active and that the depreciation book being used is against it. If it is wrong it sets it to be the first depreciation book for the fixed asset.
        ''' </summary>
        Private Shared Function ValidateFixedAsset(ByVal target As FixedAssetJournalLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' Reloading here refreshes the cached details each time the asset is checked, so later
            ' rules read the current asset.
            target.LoadProperty(_FixedAssetDetailsProperty, FixedAssetDetailInfo.GetObject(target.FixedAsset))

            If Not target.FixedAssetDetails.IsValid Then

                e.Description = "This fixed asset does not exist"
                Return False

            ElseIf Not target.FixedAssetDetails.Active Then

                e.Description = "This fixed asset is inactive"
                Return False

            End If

            ' Outside the fetch state the rule also fills defaults from the asset; during fetch
            ' they are skipped so saved values stay as loaded.
            If target.RuleState <> ValidationRuleState.OnFetch Then

                ' Setting AnalysisCode goes through the setter, which runs the analysis code
                ' rules.
                If TryCast(target.Parent, FixedAssetJournalLineList)?.RootParent?.Defaults.FA.JournalAnalysisCodeLevel = TransactionLevelMethod.ByLine Then target.AnalysisCode = target.FixedAssetDetails.AnalysisCode.Id

                ' Only a missing book is replaced, with the first book on the asset that is not
                ' disposed; if every book is disposed the book stays unset.
                If target.DepreciationBook <= 0 AndAlso target.FixedAssetDetails.DepreciationBooks.Any(Function(obj) Not obj.IsDisposed) Then

                    target.LoadProperty(_DepreciationBookProperty, target.FixedAssetDetails.DepreciationBooks.First(Function(obj) Not obj.IsDisposed).DepreciationBook.Id)

                End If

            End If

            Return True

        End Function
        ''' <summary>
        ''' Validates that the depreciation book exists, is active and is defined against the fixed asset.
        ''' </summary>
        Private Shared Function ValidateDepreciationBook(ByVal target As FixedAssetJournalLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' Reloads the cached book details each time the book is checked.
            target.LoadProperty(_DepreciationBookDetailsProperty, DepreciationBookDetailInfo.GetObject(target.DepreciationBook))

            If Not target.DepreciationBookDetails.IsValid Then

                e.Description = "This depreciation book does not exist"
                Return False

            ElseIf Not target.DepreciationBookDetails.Active Then

                e.Description = "This depreciation book is inactive"
                Return False

            End If

            ' The book must also be among the asset's books, which is why FixedAsset changes
            ' recheck this rule.
            If Not target.FixedAssetDetails.DepreciationBooks.Any(Function(obj) (obj.DepreciationBook.Id = target.DepreciationBook)) Then

                e.Description = "This depreciation book is not defined against the fixed asset"
                Return False

            End If

            ' Outside fetch, take-up is reset to match whether the book is a company book,
            ' replacing any earlier manual choice.
            If target.RuleState <> ValidationRuleState.OnFetch Then
                ' Not doing this on fetch as just goes through  and kills the data entered as it's based on settings before the data was actually loaded.

                target.LoadProperty(_GeneralLedgerTakeUpProperty, target.DepreciationBookDetails.CompanyBook)

                ' Without take-up there is no ledger account, so it is cleared and then
                ' revalidated.
                If Not target.GeneralLedgerTakeUp Then target.LoadProperty(_AccountProperty, 0)

                target.CheckRules(_AccountProperty)

            End If

            ' The posting method rules depend on the book's acquisition and disposal state, so
            ' they are rechecked even during fetch.
            target.CheckRules(_PostingMethodProperty)

            Return True

        End Function

        ''' <summary>
        ''' Validates that the account is a valid account and that it is active.
        ''' </summary>
        Private Shared Function ValidateAccount(ByVal target As FixedAssetJournalLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' With take-up off the account is forced to 0 and its details reloaded so
            ' AccountDetails matches.
            If Not target.GeneralLedgerTakeUp Then

                target.LoadProperty(_AccountProperty, 0)
                target.LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(target.Account))
                Return True

            ElseIf target.PostingMethod = FixedAssetPostingMethod.Depreciation OrElse target.PostingMethod = FixedAssetPostingMethod.Disposal Then

                ' Depreciation and Disposal never post to the chosen account (see
                ' AddGeneralLedgerPostings), so no account check applies.
                Return True

            End If

            ' Details are reloaded for the current Account before the checks below.
            target.LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(target.Account))

            If Not target.AccountDetails.IsValid Then

                e.Description = "This account does not exist"
                Return False

            ElseIf Not target.AccountDetails.IsActive Then

                e.Description = "This account is inactive"
                Return False

            ElseIf Not target.AccountDetails.AccountType.IsBase AndAlso target.AccountDetails.AccountType.IsBank Then

                ' An account whose type is a bank but not base is refused.
                e.Description = "This account is a foreign bank and cannot be used"
                Return False

            ElseIf Not target.AccountDetails.AllowJournal Then

                ' The account must also allow journal postings.
                e.Description = "This account is not flagged for journals"
                Return False

            Else

                Return True

            End If

        End Function

        ''' <summary>
        ''' Validates that the posting method being used for the line is valid for the depreciation book of the correct fixed asset.
        ''' </summary>
        Private Shared Function ValidatePostingMethod(ByVal target As FixedAssetJournalLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            Dim DBD = target.FixedAssetDetails.DepreciationBooks.DepreciationBook(target.DepreciationBook)

            If DBD Is Nothing Then Return True

            Dim Lines = TryCast(target.Parent, FixedAssetJournalLineList)

            ' HasAcquisition is True when the stored book is acquired, otherwise when another line
            ' in the list acquires the same asset and book; HasDisposal works the same way for
            ' disposals. A detached line relies on the book alone.
            Dim HasAcquisition = If(Not DBD.IsAcquired, Lines IsNot Nothing AndAlso Lines.Any(Function(obj) obj.Id <> target.Id AndAlso obj.FixedAsset = target.FixedAsset AndAlso obj.DepreciationBook = target.DepreciationBook AndAlso obj.PostingMethod = FixedAssetPostingMethod.Acquisition), True)
            Dim HasDisposal = If(Not DBD.IsDisposed, Lines IsNot Nothing AndAlso Lines.Any(Function(obj) obj.Id <> target.Id AndAlso obj.FixedAsset = target.FixedAsset AndAlso obj.DepreciationBook = target.DepreciationBook AndAlso obj.PostingMethod = FixedAssetPostingMethod.Disposal), True)

            ' Acquiring on a company book is refused while any purchase requisition, order,
            ' delivery, return, invoice or credit line refers to the asset.
            If target.PostingMethod = FixedAssetPostingMethod.Acquisition AndAlso target.DepreciationBookDetails.CompanyBook Then

                ' Table and column names are constant strings placed into the query text, and the
                ' asset identifier is passed as a parameter; the scalar result is the label of a
                ' matching document type, used in the message below.
                Dim UsedInOutstandingTransaction As String = ScalarCommand.Execute(Of String)(
                    $"SELECT 'purchase requisition' FROM {"[cr].[PurchaseRequisitionLine]"} WHERE {"FixedAssetId"} = @FixedAssetId UNION
                                                                  SELECT 'purchase order' FROM {"[cr].[PurchaseOrderLine]"} WHERE {"FixedAssetId"}= @FixedAssetId UNION
                                                                  SELECT 'purchase delivery' FROM {"[cr].[PurchaseDeliveryLine]"} WHERE {"FixedAssetId"} = @FixedAssetId UNION
                                                                  SELECT 'purchase return' FROM {"[cr].[PurchaseReturnLine]"} WHERE {"FixedAssetId"} = @FixedAssetId UNION
                                                                  SELECT 'purchase invoice' FROM {"[cr].[PurchaseInvoiceLine]"} WHERE {"FixedAssetId"} = @FixedAssetId UNION
                                                                  SELECT 'purchase credit' FROM {"[cr].[PurchaseCreditLine]"} WHERE {"FixedAssetId"} = @FixedAssetId",
                    "@FixedAssetId", target.FixedAsset)

                ' Any non-blank label means the asset is already tied to a purchase document.
                If Not String.IsNullOrWhiteSpace(UsedInOutstandingTransaction) Then

                    e.Description = $"The fixed asset cannot be acquired as it has a {UsedInOutstandingTransaction} saved or processed"
                    Return False

                End If
            End If

            Select Case target.PostingMethod

                Case FixedAssetPostingMethod.Acquisition

                    ' One acquisition per asset and book, whether stored or on another line.
                    e.Description = "The fixed asset can only have one acquisition record per depreciation book"
                    Return Not HasAcquisition

                ' Value changes need an acquisition and a book not stored as disposed.
                Case FixedAssetPostingMethod.Depreciation, FixedAssetPostingMethod.WriteDown, FixedAssetPostingMethod.Appreciation

                    If Not HasAcquisition Then

                        e.Description = "The fixed asset depreciation book must have an acquisition record first"
                        Return False

                    ElseIf DBD.IsDisposed Then

                        e.Description = "The fixed asset depreciation book shows the asset as disposed"
                        Return False

                    ElseIf target.PostingMethod = FixedAssetPostingMethod.Depreciation AndAlso DBD.DepreciationMethod.DepreciationMethodType = DepreciationMethodType.ImmediateWriteOff AndAlso DBD.HasTransactionRecords Then

                        ' Immediate write-off books accept depreciation only while the book has no
                        ' transaction records.
                        e.Description = "The fixed asset cannot be depreciated as it's deprecation method for this depreciation book is flagged as immediate write off"
                        Return False

                    ElseIf target.PostingMethod = FixedAssetPostingMethod.Depreciation AndAlso DBD.DepreciationMethod.DepreciationMethodType = DepreciationMethodType.NoDepreciation Then

                        ' No-depreciation books never accept depreciation lines.
                        e.Description = "The fixed asset cannot be depreciated as it's deprecation method for this depreciation book is flagged as no depreciation"
                        Return False

                    End If

                Case FixedAssetPostingMethod.Disposal

                    ' A disposal needs an acquisition and no existing disposal, stored or on
                    ' another line.
                    If Not HasAcquisition Then

                        e.Description = "The fixed asset depreciation book must have an acquisition record first"
                        Return False

                    ElseIf HasDisposal Then

                        e.Description = "The fixed asset depreciation book shows the asset as already disposed"
                        Return False

                    End If

                Case FixedAssetPostingMethod.GainLoss

                    ' GainLoss records come only from ExtraDisposalRecords.
                    e.Description = "Journals cannot specifiy a posting method of Gain Loss"
                    Return False

            End Select

            If target.RuleState <> ValidationRuleState.OnFetch Then

                ' The date checks depend on the posting method, so the date is revalidated once
                ' the method passes.
                target.CheckRules(_TransactionDateProperty)

                ' Depreciation and Disposal never use the chosen account, so it is cleared and
                ' revalidated.
                If target.PostingMethod = FixedAssetPostingMethod.Depreciation OrElse target.PostingMethod = FixedAssetPostingMethod.Disposal Then

                    target.LoadProperty(_AccountProperty, 0)
                    target.CheckRules(_AccountProperty)

                End If

                ' Zeroes the amount side the method cannot edit, matching CanWriteProperty: Credit
                ' for Acquisition and Appreciation, Debit for the rest.
                If target.PostingMethod = FixedAssetPostingMethod.Acquisition OrElse target.PostingMethod = FixedAssetPostingMethod.Appreciation Then

                    target.LoadProperty(_CreditProperty, 0D)

                Else

                    target.LoadProperty(_DebitProperty, 0D)

                End If

            End If

            Return True

        End Function

        Private Shared Function ProjectRequired(target As FixedAssetJournalLine, e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' The requirement applies only when the root journal forces projects at line level;
            ' for a detached line the condition is not met and the common project rule decides.
            If target?.RootParent?.Defaults.FA.ForceJournalProject AndAlso target?.RootParent?.Defaults.FA.JournalProjectLevel = TransactionLevelMethod.ByLine AndAlso target.Project = 0 Then

                e.Description = "A project is required"
                Return False

            Else

                Return CommonRules.ValidProject(target, e)

            End If

        End Function

        Private Shared Function AnalysisCodeRequired(target As FixedAssetJournalLine, e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' Same pattern as ProjectRequired, for analysis codes.
            If target?.RootParent?.Defaults.FA.ForceJournalAnalysisCode AndAlso target?.RootParent?.Defaults.FA.JournalAnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso target.AnalysisCode = 0 Then

                e.Description = "An analysis code is required"
                Return False

            Else

                Return CommonRules.ValidFixedAssetAnalysisCode(target, e)

            End If

        End Function

#End Region

#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Prevents direct construction.
        ''' </summary>
        Private Sub New()

            ' Turns off CSLA's IEditableObject handling so data-binding edits on the line do not
            ' open edit levels.
            DisableIEditableObject = True

        End Sub

#End Region

#Region " Data Access "

#Region " Fetch "

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As FixedAssetJournalLine

            ' Loaded through the child data portal, which calls Child_Fetch with the reader.
            Return DataPortal.FetchChild(Of FixedAssetJournalLine)(edr)

        End Function

#End Region

#Region " Create "

        Friend Shared Function NewObject() As FixedAssetJournalLine

            ' Creates a new line through Child_Create.
            Return DataPortal.CreateChild(Of FixedAssetJournalLine)()

        End Function

        Friend Shared Function NewObject(ByVal source As FixedAssetJournalLine) As FixedAssetJournalLine

            Return DataPortal.CreateChild(Of FixedAssetJournalLine)(source)

        End Function

        Private Sub Child_Create()

            ' New lines get a temporary Id from GetNextId, the system date and take-up on; the
            ' base Child_Create runs last.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_GeneralLedgerTakeUpProperty, True)
            MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(ByVal source As FixedAssetJournalLine)

            Child_Create()

        End Sub

#End Region

#Region " Update "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' OnFetch uses LoadProperty only, so no setter rounding or rules run while loading.
            OnFetch(edr)

        End Sub

#End Region

#Region " Insert "

        Private Sub Child_Insert(ByVal parent As FixedAssetJournal)

            ' Insert and update share one merge procedure, so both call OnInsertUpdate.
            OnInsertUpdate(parent)

        End Sub

#End Region

#Region " Update/Insert "

        Private Sub Child_Update(ByVal parent As FixedAssetJournal)

            OnInsertUpdate(parent)

        End Sub

#End Region

#Region " Delete "

        Private Sub Child_DeleteSelf(ByVal parent As FixedAssetJournal)

            ' Deletes the stored line by its Id through a stored procedure.
            OnDeleteSelf(parent)

        End Sub

#End Region

#Region " On "

        Private Sub OnFetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("FixedAssetJournalLineId"))
                LoadProperty(_FixedAssetProperty, .GetInteger("FixedAssetId"))
                LoadProperty(_DepreciationBookProperty, .GetInteger("DepreciationBookId"))
                ' The posting method is stored as an integer and converted to the enumeration.
                LoadPropertyConvert(_PostingMethodProperty, .GetInteger("FixedAssetPostingMethodId"))

                LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                LoadProperty(_GeneralLedgerTakeUpProperty, .GetBoolean("GeneralLedgerTakeUp"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' Amounts are loaded as stored, without the rounding done by the setters.
                LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                LoadProperty(_CreditProperty, .GetDecimal("Credit"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

            End With

        End Sub

        Private Sub OnDeleteSelf(ByVal parent As FixedAssetJournal)

            ' Each delete opens its own platform company connection, released by the Using blocks.
            Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = CM.Connection.CreateCommand

                    With cmd

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[fa].[deleteFixedAssetJournalLine]"

                        With .Parameters

                            .AddWithValue("@FixedAssetJournalLineId", Id)
                            ' Executes once the Id parameter is added; the stored procedure
                            ' performs the delete.
                            cmd.ExecuteNonQuery()

                        End With

                    End With

                End Using

            End Using

        End Sub

        Private Sub OnInsertUpdate(ByVal parent As FixedAssetJournal)

            Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = CM.Connection.CreateCommand

                    With cmd

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[fa].[mergeFixedAssetJournalLine]"

                        With .Parameters

                            ' The Id is sent and read back: for a new line the procedure returns
                            ' the database identifier that replaces the temporary one.
                            Dim CurrentId = .AddWithValue("@FixedAssetJournalLineId", Id)
                            CurrentId.Direction = ParameterDirection.InputOutput
                            .AddWithValue("@FixedAssetJournalId", parent.Id)
                            ' LineNo is recomputed from the current list position on every save.
                            .AddWithValue("@LineNo", LineNo)

                            .AddWithValue("@TransactionDate", TransactionDate)
                            .AddWithValue("@Reference", Reference)
                            .AddWithValue("@Description", Description)
                            .AddWithValue("@Debit", Debit)
                            .AddWithValue("@Credit", Credit)
                            .AddWithValue("@FixedAssetId", Me.FixedAsset)
                            .AddWithValue("@DepreciationBookId", Me.DepreciationBook)
                            ' The enumeration is passed as its underlying value, matching the
                            ' integer read back in OnFetch.
                            .AddWithValue("@FixedAssetPostingMethodId", PostingMethod)
                            .AddWithValue("@AccountId", Account)
                            .AddWithValue("@GeneralLedgerTakeUp", GeneralLedgerTakeUp)
                            .AddWithValue("@AnalysisCodeId", AnalysisCode)

                            .AddWithValue("@ProjectId", Project)

                            .AddWithValue("@Notes", Notes)

                            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                            cmd.ExecuteNonQuery()

                            ' Only new lines take the returned Id; existing lines keep theirs.
                            If IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(CurrentId.Value))

                        End With

                    End With

                    ' Any child objects in the field manager are then saved with the journal and
                    ' this line as parents, inside the same connection scope.
                    FieldManager.UpdateChildren(parent, Me)

                End Using

            End Using

        End Sub

#End Region

#End Region

#Region " Implementation of ITransactionLine "

        Private Function CopyITransactionLine() As ITransactionLine Implements ITransactionLine.Copy

            ' Copies via Clone, gives the copy a fresh temporary Id and marks it new so it saves
            ' as an insert; the rules run in the fetch state so the copied book, take-up, account
            ' and amounts are checked without being reset.
            Dim NewLine = Clone()
            NewLine.LoadProperty(_IdProperty, GetNextId)
            NewLine.MarkNew()
            NewLine.RunLineValidationRefreshRules()
            Return NewLine

        End Function

        Private Sub DoProcessITransactionLine() Implements ITransactionLine.DoProcess

        End Sub

        Public Property Notes As String Implements IFixedAssetJournalTransactionLine.Notes
            Get
                ' Notes has no rules attached; it is loaded in OnFetch and saved by
                ' OnInsertUpdate.
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Notes)

        Private Sub MarkAsDirtyITransactionLine() Implements ITransactionLine.MarkAsDirty

            ' Marks the line dirty without raising the property-changed notification.
            MarkDirty(True)

        End Sub

#End Region

#Region " Implementation of IProcessable "

        Public ReadOnly Property IsProcessable As Boolean Implements IProcessable.IsProcessable
            Get
                ' Processable and processed states come from the root journal; a detached line is
                ' neither.
                Return If(RootParent IsNot Nothing, DirectCast(RootParent, IProcessable).IsProcessable, False)
            End Get
        End Property

        Public ReadOnly Property IsProcessed As Boolean Implements IProcessable.IsProcessed
            Get
                ' IsProcessed makes CanWriteProperty return False for every property and makes the
                ' custom rules pass without checking.
                Return If(RootParent IsNot Nothing, DirectCast(RootParent, IProcessable).IsProcessed, False)
            End Get
        End Property

#End Region

#Region " Implementation of ICloneAsNew "

        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

            ' Turns this instance into a new line in place: marked new, given a fresh temporary Id
            ' and dated with the system date, so the next save inserts it.
            MarkNew()
            SetProperty(_IdProperty, GetNextId)
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)

        End Sub

#End Region

    End Class

End Namespace
