' Loads, edits, validates, saves and posts a cashbook batch: a header with a bank account and a
' list of cash lines, each of which may have offset lines or split lines. It uses CSLA managed
' properties, and data access runs through the data portal and stored procedures. The header is
' written first, then its children, and posting rewrites the header and every line with posted
' details. Rule checks, offset reloads after a save and the ledger, bank and job posting lists all
' walk the same Lines collection. The bank account drives the batch currency, so the bank account
' rules lock the currency once lines exist.
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Cashbook.Transaction
    <Serializable()>
    Public NotInheritable Partial Class Cashbook
        Inherits CalvefenTransactionBase(Of Cashbook, CashbookLineList, CashbookLine)
        Implements ICashbook
        Implements ICashbookTransaction
        Implements ITransactionDocument
        Implements ICloneAsNew

#Region " Business Properties "
        ''' <summary>
        ''' Backing definitions for the managed properties; values are read through GetProperty and
        ''' set either through SetProperty, which runs rules and authorisation, or through
        ''' LoadProperty, which does neither.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _BankAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankAccount)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _OffsetMethodProperty As PropertyInfo(Of OffsetMethod) = RegisterProperty(Of OffsetMethod)(Function(c) c.OffsetMethod)
        Private Shared ReadOnly _CopyPreviousLinesDateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDate)
        Private Shared ReadOnly _CopyPreviousLinesDescriptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDescription)
        Private Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesReference)
        Private Shared ReadOnly _IncrementReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncrementReference)
        Private Shared ReadOnly _DefaultGroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DefaultGroupReference)
        Private Shared ReadOnly _ExcludeGroupReferenceOnPaymentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ExcludeGroupReferenceOnPayments)
        ''' <summary>
        ''' Has no public setter; it is only assigned with LoadProperty in the bank account currency
        ''' rule and in DataPortal_Fetch, so a new batch holds Nothing here until the rule runs with
        ''' lines present.
        ''' </summary>
        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.CurrencyDetails)
        Public Overrides ReadOnly Property Id() As Integer Implements ICashbook.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gives the type of the transaction.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType() As TransactionType
            Get
                ' Fixed value; the ITransactionDocument type members return this same value.
                Return Enumerations.TransactionType.Cashbook
            End Get
        End Property

        ''' <summary>
        ''' Only an alias: reads and writes go straight to the base TransactionNumber, so both names
        ''' always hold the same value.
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Property CashbookNumber() As String
            Get
                Return TransactionNumber
            End Get
            Set(ByVal value As String)
                TransactionNumber = value
            End Set
        End Property

        Public Property BankAccount() As Integer Implements ICashbook.BankAccount
            Get
                Return GetProperty(_BankAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_BankAccountProperty, value)
            End Set
        End Property

        Public Property Description() As String Implements ICashbook.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Public Property OffsetMethod() As OffsetMethod Implements ICashbookTransaction.OffsetMethod
            Get
                Return GetProperty(_OffsetMethodProperty)
            End Get
            Set(ByVal value As OffsetMethod)
                SetProperty(_OffsetMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Not stored on the object; each read looks up the cached detail for the current
        ''' BankAccount id, so changing BankAccount changes what this returns on the next read.
        ''' </summary>
        Public ReadOnly Property BankAccountDetails() As BankAccountDetailInfo Implements ICashbook.BankAccountDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of BankAccountDetailInfo)(BankAccount)
            End Get
        End Property

        Public Property CopyPreviousLinesDate() As Boolean Implements ICashbookTransaction.CopyPreviousLinesDate
            Get
                Return GetProperty(_CopyPreviousLinesDateProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CopyPreviousLinesDateProperty, value)
            End Set
        End Property

        Public Property CopyPreviousLinesDescription() As Boolean Implements ICashbookTransaction.CopyPreviousLinesDescription
            Get
                Return GetProperty(_CopyPreviousLinesDescriptionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CopyPreviousLinesDescriptionProperty, value)
            End Set
        End Property

        Public Property IncrementReference() As Boolean Implements ICashbookTransaction.IncrementReference
            Get
                Return GetProperty(_IncrementReferenceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncrementReferenceProperty, value)
            End Set
        End Property

        Public Property CopyPreviousLinesReference() As Boolean Implements ICashbookTransaction.CopyPreviousLinesReference
            Get
                Return GetProperty(_CopyPreviousLinesReferenceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CopyPreviousLinesReferenceProperty, value)
            End Set
        End Property

        Public Property DefaultGroupReference() As String Implements ICashbookTransaction.DefaultGroupReference
            Get
                Return GetProperty(_DefaultGroupReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DefaultGroupReferenceProperty, value)
            End Set
        End Property

        Public Property ExcludeGroupReferenceOnPayments() As Boolean Implements ICashbookTransaction.ExcludeGroupReferenceOnPayments
            Get
                Return GetProperty(_ExcludeGroupReferenceOnPaymentsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ExcludeGroupReferenceOnPaymentsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the currency the batch was started with; BankAccountChangeCurrencyCheck compares
        ''' new bank choices against it.
        ''' </summary>
        Public ReadOnly Property CurrencyDetails As CurrencyDetailInfo
            Get
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        ' NOTE: Any BLL rules for properties of this object that are shared with
        '         other transaction types should be added to CalvefenTransactionBase

        Protected Overrides ReadOnly Property TransactionDatesToCheck() As IEnumerable(Of Date)
            Get
                ' Builds the distinct transaction dates for the base date checks, in order of
                ' first appearance. Lines that don't implement ICashbookTransactionLine add
                ' nothing; two lines on the same date and one on another give two entries, and an
                ' empty Lines gives an empty list.
                Dim tranDates As New List(Of Date)

                For Each cline As ITransactionLine In Lines
                    If TypeOf (cline) Is ICashbookTransactionLine Then
                        If Not tranDates.Contains(CType(cline, ICashbookTransactionLine).TransactionDate) Then
                            tranDates.Add(CType(cline, ICashbookTransactionLine).TransactionDate)
                        End If
                    End If
                Next
                Return tranDates
            End Get
        End Property

        ''' <summary>
        ''' Shared Implementations from Interface
        ''' </summary>
        ''' <remarks></remarks>
        Private ReadOnly Property ICashbook_Lines() As ICashbookLineList Implements ICashbook.Lines
            Get
                ' Exposes the base Lines through the ICashbook interface without a public member
                ' of its own.
                Return MyBase.Lines
            End Get
        End Property

        ''' <summary>
        ''' False unless SetBypassSecurityChecks changes it; the base class reads it through the
        ''' override below.
        ''' </summary>
        Private _bypassSecurityChecks As Boolean = False
        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                Return _bypassSecurityChecks
            End Get
        End Property

        ' NOTE: Any BLL rules for properties of this object that are shared with
        '         other transaction types should be added to CalvefenTransactionBase
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' A broken rule on BankAccount makes the batch invalid regardless of the base
                ' result; for example, an inactive bank account fails here even if the base
                ' reports no other broken rules.
                If BrokenRulesCollection.GetFirstBrokenRule(_BankAccountProperty.Name) IsNot Nothing Then
                    Return False
                End If

                Return MyBase.IsValid
            End Get
        End Property

#End Region

#Region " Transaction Summary's Postings "
        Protected Overrides ReadOnly Property DebtorLedgerPostings() As IEnumerable(Of IPostDRTransactionLine)
            Get
                ' Each posting property builds a new list on every read and lets every line append
                ' its own entries, so a line may add none or several, and the order follows Lines.
                Dim dblist As New List(Of IPostDRTransactionLine)
                Lines.ToList.ForEach(Sub(obj) obj.AddDebtorPostings(dblist))
                Return dblist
            End Get
        End Property

        Protected Overrides ReadOnly Property CreditorLedgerPostings() As IEnumerable(Of IPostCRTransactionLine)
            Get
                Dim crlist As New List(Of IPostCRTransactionLine)
                Lines.ToList.ForEach(Sub(obj) obj.AddCreditorPostings(crlist))
                Return crlist
            End Get
        End Property

        Protected Overrides ReadOnly Property JobLedgerPostings() As IEnumerable(Of IPostJCTransactionLine)
            Get
                Dim list As New List(Of IPostJCTransactionLine)
                Lines.ToList.ForEach(Sub(obj) obj.AddJobLedgerPostings(list))
                Return list
            End Get
        End Property

        Protected Overrides ReadOnly Property BankPostings() As IEnumerable(Of IPostBKTransactionLine)
            Get
                Dim list As New List(Of IPostBKTransactionLine)
                Lines.ToList.ForEach(Sub(obj) obj.AddBankPostings(list))
                Return list
            End Get
        End Property
#End Region

        Protected Overrides Sub OnBeforeClone()
            ''' ensure that any offsets that have not been modified are 
            ''' not saved down from here as we should reload the offsets 
            ''' from the database
            Lines.Cast(Of CashbookLine).ToList.ForEach(Sub(obj) obj.RemoveUnmodifiedOffsets())
        End Sub

        Protected Overrides Sub OnAfterSave()
            ''' Reload offsets on unposted transaction only
            ''' This is in place to allow the TransactionId for both the offset
            ''' and the parent to be populated after the initial save
            If Not IsDirty AndAlso Not IsProcessed Then
                ' Runs only when the save left the object clean and unposted. Split lines don't
                ' reload their own offsets; each child split line that supports offsets reloads
                ' instead, while other lines reload their own.
                For Each lineItem As CashbookLine In Lines
                    If lineItem.AccountType = CashbookTransactionLineType.SPLIT Then
                        For Each splitLine In lineItem.SplitLines
                            If TypeOf (splitLine) Is ITransactionLineOffsets Then
                                CType(splitLine, ITransactionLineOffsets).ReloadOffsets()
                            End If
                        Next
                    Else
                        If TypeOf (lineItem) Is ITransactionLineOffsets Then
                            CType(lineItem, ITransactionLineOffsets).ReloadOffsets()
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Posting path: rules are checked with the update state, then the whole batch is rewritten
        ''' through DoInsertUpdate with IsPosted set.
        ''' </summary>
        Protected Overrides Sub DoProcess()
            ' Check all of the construction/process rules
            CheckRules(ValidationRuleState.OnUpdate)

            ' Every line is written again along with the header, which is now saved as posted.
            Lines.ToList.ForEach(Sub(obj)
                                     ' Clean lines are forced dirty so the child update writes
                                     ' every line, not only the edited ones, with the posted flag.
                                     If Not obj.IsDirty Then DirectCast(obj, ITransactionLine).MarkAsDirty()
                                 End Sub)

            ' True adds BatchNo and SequenceNo to the header parameters and logs a Process entry
            ' instead of Add or Update.
            DoInsertUpdate(True)
        End Sub

        Protected Overrides Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
            ' Base postings are added first; each line's general ledger postings are then appended
            ' to the same list in line order.
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            Lines.ToList.ForEach(Sub(obj) obj.AddGeneralLedgerPostings(AutoPostings, Postings))

        End Sub

        ''' <summary>
        ''' Applies DefaultGroupReference to the lines. A split line sets it only on its first split
        ''' line, and only when split lines exist. Other lines always get it when
        ''' ExcludeGroupReferenceOnPayments is False; when it is True, only lines whose Payment is
        ''' zero get it. For example, with the exclusion on, a line paying 50 keeps its reference
        ''' while a zero-payment line is overwritten.
        ''' </summary>
        Public Sub ResetGroupReference()
            For Each LineItem In Lines

                If LineItem.AccountType = CashbookTransactionLineType.SPLIT Then
                    ' Only the reference for the first split line should be set 
                    ' if there are any split lines.

                    If LineItem.SplitLines.Count > 0 Then
                        ' Assumes SplitLines is a CashbookLineList; only index 0 is changed, and
                        ' later split lines keep their own references.
                        DirectCast(CObj(LineItem.SplitLines), CashbookLineList)(0).GroupReference = DefaultGroupReference
                    End If
                ElseIf ExcludeGroupReferenceOnPayments = False Then


                    LineItem.GroupReference = DefaultGroupReference
                ElseIf LineItem.Payment = 0 Then
                    LineItem.GroupReference = DefaultGroupReference
                End If

            Next
        End Sub

        ''' <summary>
        ''' Sets the flag that BypassSecurityChecks returns; it stays set until called again.
        ''' </summary>
        Public Sub SetBypassSecurityChecks(ByVal bypass As Boolean)
            Me._bypassSecurityChecks = bypass
        End Sub

        ''' <summary>
        ''' Appends the template's lines after any existing lines and replaces the header
        ''' Description with the template's. The selected date and header settings are passed to
        ''' each new line.
        ''' </summary>
        Public Sub AddTemplateDocument(templateId As Integer, selectedTransactionDate As DateTime) Implements ICashbookTransaction.AddTemplateDocument

            ' Retrieve the template
            Dim template As CashbookTemplate = CalvefenGeneralBusinessBase(Of CashbookTemplate).ReadObject(templateId)

            ' Tracker for raising change events
            Dim rleOld As Boolean = Lines.RaiseListChangedEvents

            ' defualt offset number - this will be populated from the routine below
            Dim offsetNo As CashbookLine = Nothing

            ' Store current offset method setting
            Dim omold As OffsetMethod = OffsetMethod

            ' The Finally block restores OffsetMethod and list events and reruns rules even if
            ' reading or populating a template line throws.
            Try

                ' suspend change events and set to offset by transaction to 
                ' avoid validation conflicts
                Lines.RaiseListChangedEvents = False
                ' Offset method is held at ByTransaction only while the template lines are added;
                ' the previous value is restored in Finally.
                OffsetMethod = Enumerations.OffsetMethod.ByTransaction

                ' base description from template in case new transaction
                Description = template.Description

                ' Add Transaction Lines.
                For Each tLine As CashbookTemplateLine In template.Lines

                    ' Create a new line based on the template line
                    Dim newLine As CashbookLine = Lines.AddNew(tLine.AccountType)

                    ' Only CopyPreviousLinesDescription, DefaultGroupReference and
                    ' CopyPreviousLinesReference are passed from the header; CopyPreviousLinesDate
                    ' and IncrementReference are not. The same offsetNo variable and the live
                    ' Lines list are shared across every iteration.
                    newLine.TemplatePopulateLineData(tLine,
                                                     offsetNo,
                                                     Lines,
                                                     selectedTransactionDate,
                                                     CopyPreviousLinesDescription,
                                                     DefaultGroupReference,
                                                     CopyPreviousLinesReference,
                                                     Defaults)

                Next

            Finally

                ' Reinstate offet method
                OffsetMethod = omold

                ' Restore the change events
                Lines.RaiseListChangedEvents = rleOld

                ' Tell CSLA that the collection has changed
                PropertyHasChanged(_LinesProperty.Name)

                ' Recheck all Rules
                CheckRules(ValidationRuleState.OnFetch)

            End Try

        End Sub

        ''' <summary>
        ''' Adds offset rule checks to the base locking checks, using the update rule state for
        ''' every offset line reached.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()

            ' Ensure Base Checks Run
            MyBase.DoCheckRulesWithLocking()

            ' This local list shadows the Lines property, so Me.Lines is needed to reach the real
            ' collection.
            Dim Lines As New List(Of CashbookLine)
            For Each l In Me.Lines
                Lines.Add(l)
            Next

            Lines.ForEach(Sub(obj)

                              ' Non-split lines check their own offsets. Split lines check only
                              ' the offsets of each child split line, not offsets on the split
                              ' parent itself.
                              If obj.AccountType <> CashbookTransactionLineType.SPLIT Then

                                  ' Rules run over a copied list rather than the live OffsetLines
                                  ' collection.
                                  Dim offsets As New List(Of CashbookLineOffset)

                                  For Each offset In obj.OffsetLines
                                      offsets.Add(offset)
                                  Next

                                  offsets.ForEach(Sub(obj2) obj2.CheckRules(ValidationRuleState.OnUpdate))

                              Else
                                  For Each cline As CashbookLine In obj.SplitLines
                                      Dim offsets As New List(Of CashbookLineOffset)

                                      For Each offset In cline.OffsetLines
                                          offsets.Add(offset)
                                      Next

                                      offsets.ForEach(Sub(obj2) obj2.CheckRules(ValidationRuleState.OnUpdate))

                                  Next
                              End If

                          End Sub)

        End Sub

        ''' <summary>
        ''' IncrementReference is read-only while CopyPreviousLinesReference is False; every other
        ''' property, and that one when copying is on, falls through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' Increment Reference property should only allow to be edited 
            ' if CopyPreviousLinesReference is true
            If propertyName.Equals(_IncrementReferenceProperty.Name) AndAlso
                Not CopyPreviousLinesReference Then
                Return False

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Base rules are added first, then the cashbook-specific rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            ' The duplicate number rule below is given the cashbook table and its number and id
            ' columns, so duplicates are checked against stored cashbooks.
            MyBase.AddBusinessRules()

            ' No duplicate Transaction Numbers allowed when manual numbering 
            ' is used
            ValidationRules.AddRule(Of Cashbook, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(
                    AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed,
                    New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _
                                      _IdProperty.Name, _
                                      _IsAutomaticProperty.Name, _
                                      "[cb].[Cashbook]", "CashbookNumber", _
                                      "CashbookId", Nothing))

            ' The priority numbers order the two bank account rules, so the currency check runs
            ' before the validity and active check.
            ValidationRules.AddRule(Of Cashbook)(AddressOf BankAccountChangeCurrencyCheck, _BankAccountProperty, 0)
            ValidationRules.AddRule(Of Cashbook)(AddressOf BankAccountValidated, _BankAccountProperty, 1)

            ValidationRules.AddRule(Of Cashbook)(AddressOf IncrementReferenceAllowed,
                                                _CopyPreviousLinesReferenceProperty)

        End Sub

        ''' <summary>
        ''' With no lines any bank is accepted, and CurrencyDetails is not touched. With lines and a
        ''' stored currency, a bank in another currency fails with a message naming the batch
        ''' currency code. Otherwise CurrencyDetails is reloaded from the new bank, so a batch with
        ''' lines but no currency yet takes the currency of the chosen bank.
        ''' </summary>
        Private Shared Function BankAccountChangeCurrencyCheck(target As Cashbook, e As Csla.Validation.RuleArgs) As Boolean

            If target.Lines.Count < 1 Then
                ' allow any selection when no lines
                Return True
            End If

            ' Once lines exist and the batch has a currency, the newly chosen bank's currency must
            ' match the batch's current currency.
            If target.CurrencyDetails IsNot Nothing AndAlso BankAccountDetailInfo.GetObject(target.BankAccount).Currency.Id <> target.CurrencyDetails.Id Then
                ' The message shows the code of the currency the batch already has, not the
                ' currency of the rejected bank.
                e.Description = String.Format("Lines exist - choose a bank that uses the same currency that the batch entry was started with ({0})", target.CurrencyDetails.Code)
                Return False
            End If

            ' Reset the currency as different bank account may use different currency
            target.LoadProperty(_CurrencyDetailsProperty, DetailInfoCache.GetCache().GetObject(Of CurrencyDetailInfo)(target.BankAccountDetails.Currency.Id))

            Return True
        End Function

        ''' <summary>
        ''' BankAccount of zero or below skips both checks and passes; a positive id fails when its
        ''' cached detail is invalid, or when it is valid but inactive.
        ''' </summary>
        Private Shared Function BankAccountValidated(target As Cashbook, e As Csla.Validation.RuleArgs) As Boolean
            If target.BankAccount > 0 Then
                If Not target.BankAccountDetails.IsValid Then
                    e.Description = "Bank Account is not valid"
                    Return False
                End If
                If Not target.BankAccountDetails.Active Then
                    e.Description = "Bank Account is not active"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Acts only when RuleState is zero; in any other state it returns True without changes. It
        ''' never reports a broken rule.
        ''' </summary>
        Private Shared Function IncrementReferenceAllowed(target As Cashbook, e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> 0 Then
                Return True
            End If

            ' Force as false when copy previous lines reference is false
            If Not target.CopyPreviousLinesReference Then

                ' LoadProperty sets the value without running rules or the CanWriteProperty check
                ' that blocks edits of this property.
                target.LoadProperty(_IncrementReferenceProperty, False)

            End If

            ' Increment reference is always allowed
            Return True

        End Function

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances come only from the data portal and the shared factory methods.
        ''' </summary>
        Private Sub New()
            ' Force factory methods to be used for creating new instances
        End Sub

        ''' <summary>
        ''' Create a new batch based on a cashbook template
        ''' </summary>
        ''' <param name="template"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Overloads Function GetObject(template As ICashbook, transactionDate As Date, groupReference As String, excludeGroupReferenceOnPayments As Boolean) As Cashbook
            ' Goes through DataPortal_Create with TemplateCriteria, which copies the template's
            ' bank account and lines but not its Description.
            Return DataPortal.Create(Of Cashbook)(New TemplateCriteria(template, transactionDate, groupReference, excludeGroupReferenceOnPayments))
        End Function

        ''' <summary>
        ''' Looks up the cashbook id by its number and loads it through the base GetObject; throws
        ''' DoesNotExistException when no row matches. Only fixed identifiers are formatted into the
        ''' SQL text; the number travels as a parameter.
        ''' </summary>
        Public Shared Overloads Function GetObject(sourceObject As ITransaction, transactionNumber As String) As Cashbook

            Dim Id As Integer? = ScalarCommand.Execute(Of Integer?)(
                        String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", "CashbookId", "[cb].[Cashbook]", "CashbookNumber"),
                        "@TransactionNumber", transactionNumber)

            If Id.HasValue Then
                Return CalvefenTransactionBase(Of Cashbook, CashbookLineList, CashbookLine).GetObject(sourceObject, Id.Value)
            End If

            Throw New DoesNotExistException(GetType(Cashbook))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Blank batch: defaults from OnCreate and then base creation; no bank account, description
        ''' or currency is set.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            OnCreate()

            ' Call the parent's create
            MyBase.DataPortal_Create()

        End Sub

        ' Just copy reference data from template and create a blank transaction
        Protected Overloads Sub DataPortal_Create(criteria As TemplateCriteria)

            ' OnCreate runs first, so the criteria values loaded next replace its defaults,
            ' including ExcludeGroupReferenceOnPayments.
            OnCreate()

            LoadProperty(_BankAccountProperty, criteria.Template.BankAccount)
            LoadProperty(_DefaultGroupReferenceProperty, criteria.DefaultGroupReference)
            LoadProperty(_ExcludeGroupReferenceOnPaymentsProperty, criteria.ExcludeGroupReferenceOnPayments)

            ' Lines are built from the template lines using the supplied transaction date.
            LoadProperty(_LinesProperty, CashbookLineList.GetList(criteria.Template.Lines, criteria.TransactionDate))
            ' ensure that all offsets are loaded with the parent properties
            Lines.ToList.ForEach(Sub(obj) CType(obj, ICashbookLine).UpdateParentProperties())

            ' The group reference is applied only after the lines and the exclusion flag are
            ' loaded, because ResetGroupReference reads both; rules are checked afterwards.
            ResetGroupReference()
            CheckRules(ValidationRuleState.OnFetch)

            ' Call the parent's create
            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Shared defaults for both create paths: a new id, an empty line list, offset by offset,
        ''' and all copy and increment flags set to True. Description and CurrencyDetails stay
        ''' unset.
        ''' </summary>
        Private Sub OnCreate()

            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_LinesProperty, CashbookLineList.NewList)
            LoadProperty(_OffsetMethodProperty, Enumerations.OffsetMethod.ByOffset)
            LoadProperty(_CopyPreviousLinesDateProperty, True)
            LoadProperty(_CopyPreviousLinesDescriptionProperty, True)
            LoadProperty(_IncrementReferenceProperty, True)
            LoadProperty(_CopyPreviousLinesReferenceProperty, True)
            LoadProperty(_ExcludeGroupReferenceOnPaymentsProperty, True)

        End Sub

        ''' <summary>
        ''' The first result set holds the header row and the next one the lines; a missing header
        ''' row throws DoesNotExistException.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of Cashbook, Integer))

            ' Offset method isn't read from the database, so every fetched batch starts as
            ' ByOffset.
            LoadProperty(_OffsetMethodProperty, Enumerations.OffsetMethod.ByOffset)

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = mgr.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[cb].[getCashbook]"
                    cm.Parameters.AddWithValue("@CashbookId", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(cm.ExecuteReader)
                        With dr

                            ' Position Reader
                            If Not .Read Then Throw New DoesNotExistException(Me.GetType)

                            LoadProperty(_IdProperty, .GetInteger("CashbookId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("CashbookNumber"))
                            ' IsAutomatic is set only when automatic numbering is in use;
                            ' otherwise it keeps its default.
                            If UseAutomaticNumbering Then
                                LoadProperty(_IsAutomaticProperty, True)
                            End If

                            LoadProperty(_BankAccountProperty, .GetInteger("BankAccountId"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))

                            LoadProperty(_CopyPreviousLinesDateProperty, .GetBoolean("CopyPreviousLinesDate"))
                            LoadProperty(_CopyPreviousLinesDescriptionProperty, .GetBoolean("CopyPreviousLinesDescription"))
                            LoadProperty(_IncrementReferenceProperty, .GetBoolean("IncrementReference"))
                            LoadProperty(_CopyPreviousLinesReferenceProperty, .GetBoolean("CopyPreviousLinesReference"))
                            LoadProperty(_DefaultGroupReferenceProperty, .GetString("DefaultGroupReference"))
                            LoadProperty(_ExcludeGroupReferenceOnPaymentsProperty, .GetBoolean("ExcludeGroupReferenceOnPayments"))

                            ' Currency isn't stored with the cashbook; it is derived from the
                            ' fetched bank account's currency, so BankAccountId must be loaded
                            ' first.
                            LoadProperty(_CurrencyDetailsProperty, DetailInfoCache.GetCache().GetObject(Of CurrencyDetailInfo)(BankAccountDetails.Currency.Id))

                            ' A stored posted flag marks the object processed, and OnAfterSave
                            ' then skips the offset reload.
                            If .GetBoolean("IsPosted") = True Then
                                MarkProcessed()
                            End If

                            ' these properties are settable so we have them as locally modifiable variables
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")

                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            ' Load child objects
                            .NextResult()

                            ' Lines are read from the second result set, then rules are checked
                            ' before the offsets receive the parent properties.
                            LoadProperty(_LinesProperty, CashbookLineList.GetList(dr))

                            ' Check all object rules and property rules
                            CheckRules(ValidationRuleState.OnFetch)

                            ' ensure that all offsets are loaded with the parent properties
                            Lines.ToList.ForEach(Sub(obj) CType(obj, ICashbookLine).UpdateParentProperties())

                        End With
                    End Using

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Insert and update share one merge procedure, each inside a transaction scope, with
        ''' IsPosted False.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of Cashbook, Integer))
            ' The log entry is written before the delete procedure runs, inside the same
            ' transaction scope.
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

                Using cm = mgr.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[cb].[deleteCashbook]"

                    With cm
                        .Parameters.AddWithValue("@CashbookId", criteria.Value)
                        .ExecuteNonQuery()
                    End With

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Save Cashbook transaction
        ''' </summary>
        ''' <param name="IsPosted">True if this routine is being called from BatchPost object</param>
        ''' <remarks>
        ''' Join of an UPDATE / INSERT statement to check if the record 
        ''' exists already, updating if it does or inserting if it doesn't in 1 sql
        ''' command - rather than issuing a SELECT to check and then performing an
        ''' UPDATE or INSERT
        ''' </remarks>
        Private Sub DoInsertUpdate(IsPosted As Boolean)

            ' Writes the header through the merge procedure, reads back the id and modification
            ' time, logs the action, and then saves the children.
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = mgr.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[cb].[mergeCashbook]"

                    With cm

                        ' The id and LastModifiedOn are sent in and read back, so a new batch gets
                        ' its stored id and both get the server's timestamp.
                        Dim paramBatchId As SqlClient.SqlParameter = .Parameters.AddWithValue("@CashbookId", Id)
                        paramBatchId.Direction = ParameterDirection.InputOutput

                        ' Parameters used for Add and output of TranOutNo and LastModified
                        ' date and time
                        Dim paramOBSTime As SqlClient.SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", System.DateTime.Now)
                        paramOBSTime.Direction = ParameterDirection.InputOutput

                        ' *************************************************
                        ' Update Automatic Number
                        ' *************************************************
                        If Me.IsAutomatic AndAlso Me.IsNew Then
                            ' A number is taken from the auto-number only for new automatic
                            ' batches; existing batches keep their number on later saves.
                            LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                        End If

                        .Parameters.AddWithValue("@CashbookNumber", Me.TransactionNumber)
                        .Parameters.AddWithValue("@BankAccountId", Me.BankAccount)
                        .Parameters.AddWithValue("@Description", Me.Description)

                        .Parameters.AddWithValue("@CopyPreviousLinesDate", Me.CopyPreviousLinesDate)
                        .Parameters.AddWithValue("@CopyPreviousLinesDescription", Me.CopyPreviousLinesDescription)
                        .Parameters.AddWithValue("@IncrementReference", Me.IncrementReference)
                        .Parameters.AddWithValue("@CopyPreviousLinesReference", Me.CopyPreviousLinesReference)
                        .Parameters.AddWithValue("@DefaultGroupReference", Me.DefaultGroupReference)
                        .Parameters.AddWithValue("@ExcludeGroupReferenceOnPayments", Me.ExcludeGroupReferenceOnPayments)

                        .Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)

                        .Parameters.AddWithValue("@IsPosted", IsPosted)

                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)

                        .Parameters.AddWithValue("@ApplicationKey", "<application-key>")

                        ' If we are attempting to flag the transaction as posted then add
                        ' the transaction number
                        If IsPosted Then
                            ' Batch and sequence numbers are sent only when posting.
                            .Parameters.AddWithValue("@BatchNo", BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", SequenceNo)
                        End If

                        .ExecuteNonQuery()

                        ' Set LastModified BY Info
                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        ' Read after ExecuteNonQuery, when the output values have been filled.
                        _LastModifiedDateTime = Convert.ToDateTime(paramOBSTime.Value)

                        ' New Items
                        If Me.IsNew Then
                            ' Only new batches replace the id, and their created details copy the
                            ' modification values just read back.
                            LoadProperty(_IdProperty, Convert.ToInt32(paramBatchId.Value))

                            ' Only set CreatedBy info if IsNew
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If


                        ' Posting logs Process. Otherwise Add or Update is chosen from IsNew,
                        ' which the code above leaves unchanged.
                        If IsPosted = True Then
                            ' Write posted transaction to log
                            ApplicationLog.WriteEntry(Me.Id, Me.GetType, ApplicationLogAction.Process)
                        Else
                            ' Write transaction to log
                            ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Update))
                        End If

                        ' Children are saved after the header, once Id holds the value returned by
                        ' the procedure, and receive the same posted flag.
                        FieldManager.UpdateChildren(Me, IsPosted)

                    End With
                End Using
            End Using
        End Sub

#End Region


#Region " Template Document "
        ''' <summary>
        ''' Immutable criteria for the template create path; marked Serializable so it can be passed
        ''' through the data portal.
        ''' </summary>
        <Serializable()>
        Protected Friend Class TemplateCriteria
            Inherits CriteriaBase

            Private ReadOnly _template As ICashbook

            Public ReadOnly Property Template() As ICashbook
                Get
                    Return _template
                End Get
            End Property

            Private ReadOnly _transactionDate As Date

            Public ReadOnly Property TransactionDate() As Date
                Get
                    Return _transactionDate
                End Get
            End Property

            Private ReadOnly _defaultGroupReference As String

            Public ReadOnly Property DefaultGroupReference() As String
                Get
                    Return _defaultGroupReference
                End Get
            End Property

            Private ReadOnly _excludeGroupReferenceOnPayments As Boolean
            Public ReadOnly Property ExcludeGroupReferenceOnPayments() As Boolean
                Get
                    Return _excludeGroupReferenceOnPayments
                End Get
            End Property

            Public Sub New(template As ICashbook, transactionDate As Date, defaultGroupReference As String, excludeGroupReferenceOnPayments As Boolean)
                _template = template
                _transactionDate = transactionDate
                _defaultGroupReference = defaultGroupReference
                _excludeGroupReferenceOnPayments = excludeGroupReferenceOnPayments
            End Sub

        End Class

#End Region

#Region " ITransactionDocument Shared Members "

        ''' <summary>
        ''' A cashbook has no single account at header level, so zero is returned.
        ''' </summary>
        Private ReadOnly Property ITransactionDocument_AccountId() As Integer Implements ITransactionDocument.AccountId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITransactionDocument_SourceTransactionType() As TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property ITransactionDocument_TransactionId() As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property ITransactionDocument_TransactionReference() As String Implements ITransactionDocument.TransactionReference
            Get
                Return TransactionNumber
            End Get
        End Property

        Private ReadOnly Property ITransactionDocument_TransactionType() As TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

#End Region

#Region " ICloneAsNew Implementation "

        ''' <summary>
        ''' Turns the loaded batch into a new unsaved one with a fresh id. An automatic batch gets
        ''' the default auto-number text, and a manual batch gets an empty number. Lines and the
        ''' other header values are left as they are, and rules are rerun.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

            'Update Values to reflect a new record
            MarkNew()
            LoadProperty(_IdProperty, GetNextId())

            If UseAutomaticNumbering Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TransactionNumberProperty, String.Empty)
            End If

            CheckRules(ValidationRuleState.OnFetch)

        End Sub

#End Region

    End Class
End Namespace
