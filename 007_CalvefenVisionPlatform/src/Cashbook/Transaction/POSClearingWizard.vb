' Gathers POS transactions for a filter date, users and payment types, turns them into clearing
' lines, and can post those lines as a single cashbook transaction. GetObject fills defaults
' through DataPortal_Create. The caller then sets the filters and calls BuildTransactionList and
' then BuildSourceList. Saving runs DataPortal_Insert, which adds one GL line per source item to a
' new Cashbook, then saves or processes it and records its id in CashbookId. Any ordinary property
' edit discards both built lists, so they have to be rebuilt after the filters or settings change.
' Most validation rules only apply while CreateCashbook is True.
Imports System.Security.Permissions
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common

Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager

Namespace Cashbook.Transaction

    <Serializable()> _
    Public Class POSClearingWizard
        Inherits CalvefenGeneralBusinessBase(Of POSClearingWizard)
        Implements Core.ILockableObject

#Region " Business Methods "

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankAccount)
        Public Property BankAccount() As Integer
            Get
                Return GetProperty(_BankAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_BankAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankDetailsProperty As PropertyInfo(Of Platform.GeneralLedger.BankAccountDetailInfo) = RegisterProperty(Of Platform.GeneralLedger.BankAccountDetailInfo)(Function(c) c.BankDetails)
        ''' <summary>
        ''' Lazily caches the bank account detail record. It reloads whenever the cached record's Id
        ''' no longer matches BankAccount, so the validation rules always read details for the
        ''' account currently selected.
        ''' </summary>
        Private ReadOnly Property BankDetails() As Platform.GeneralLedger.BankAccountDetailInfo
            Get
                If Not FieldManager.FieldExists(_BankDetailsProperty) _
                        OrElse GetProperty(_BankDetailsProperty).Id <> BankAccount Then
                    LoadProperty(_BankDetailsProperty, Calvefen.Vision.Platform.GeneralLedger.BankAccountDetailInfo.GetObject(BankAccount))
                End If
                Return GetProperty(_BankDetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TaxCodeDetailsProperty As PropertyInfo(Of Platform.Common.TaxCodeDetailInfo) = RegisterProperty(Of Platform.Common.TaxCodeDetailInfo)(Function(c) c.TaxCodeDetails)
        ''' <summary>
        ''' Same lazy-reload pattern as BankDetails, keyed on TaxCode, so ValidTaxCode checks the
        ''' tax code currently selected.
        ''' </summary>
        Private ReadOnly Property TaxCodeDetails() As Platform.Common.TaxCodeDetailInfo
            Get
                If Not FieldManager.FieldExists(_TaxCodeDetailsProperty) _
                        OrElse GetProperty(_TaxCodeDetailsProperty).Id <> TaxCode Then
                    LoadProperty(_TaxCodeDetailsProperty, Platform.Common.TaxCodeDetailInfo.GetObject(TaxCode))
                End If
                Return GetProperty(_TaxCodeDetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        <Validation.Required()> _
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        <Validation.StringLength(25)> _
        Public Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TransactionNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _FirstReferenceNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstReferenceNumber)
        <Validation.StringLength(25)> _
        Public Property FirstReferenceNumber() As String
            Get
                Return GetProperty(_FirstReferenceNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_FirstReferenceNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncrementalReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncrementalReference)
        Public Property IncrementalReference() As Boolean
            Get
                Return GetProperty(_IncrementalReferenceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncrementalReferenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _FilterDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.FilterDate)
        <Validation.Required()> _
        Public Property FilterDate() As Date
            Get
                Return GetProperty(_FilterDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_FilterDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupReference)
        <Validation.StringLength(25)> _
        Public Property GroupReference() As String
            Get
                Return GetProperty(_GroupReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupReferenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CreateCashbookProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CreateCashbook)
        Public Property CreateCashbook() As Boolean
            Get
                Return GetProperty(_CreateCashbookProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CreateCashbookProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProcessCashbookProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ProcessCashbook)
        Public Property ProcessCashbook() As Boolean
            Get
                Return GetProperty(_ProcessCashbookProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ProcessCashbookProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' These three filter strings start as "-2" in DataPortal_Create. Only Users and
        ''' PaymentTypes reach POSClearingWizardTransactionInfoList.GetList; MachineNames is not
        ''' passed to it.
        ''' </summary>
        Private Shared ReadOnly _MachineNamesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MachineNames)
        Public Property MachineNames() As String
            Get
                Return GetProperty(_MachineNamesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MachineNamesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UsersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Users)
        Public Property Users() As String
            Get
                Return GetProperty(_UsersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_UsersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PaymentTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PaymentTypes)
        Public Property PaymentTypes() As String
            Get
                Return GetProperty(_PaymentTypesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PaymentTypesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionListProperty As PropertyInfo(Of POSClearingWizardTransactionInfoList) = RegisterProperty(Of POSClearingWizardTransactionInfoList)(Function(c) c.TransactionList)
        ''' <summary>
        ''' Only BuildTransactionList replaces this list, and OnPropertyChanged nulls it when
        ''' another property changes. It can therefore be Nothing until BuildTransactionList is
        ''' called again.
        ''' </summary>
        Public ReadOnly Property TransactionList() As POSClearingWizardTransactionInfoList
            Get
                Return GetProperty(_TransactionListProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceListProperty As PropertyInfo(Of POSClearingWizardInfoList) = RegisterProperty(Of POSClearingWizardInfoList)(Function(c) c.SourceList)
        ''' <summary>
        ''' Built from TransactionList by BuildSourceList. DataPortal_Insert reads it to create one
        ''' cashbook line per item, then sets it to Nothing.
        ''' </summary>
        Public ReadOnly Property SourceList() As POSClearingWizardInfoList
            Get
                Return GetProperty(_SourceListProperty)
            End Get
        End Property

        Private Shared ReadOnly _CashbookIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CashbookId)
        ''' <summary>
        ''' Loaded only by DataPortal_Insert when a cashbook is created. When CreateCashbook is
        ''' False it keeps its default of 0.
        ''' </summary>
        Public ReadOnly Property CashbookId As Integer
            Get
                Return GetProperty(_CashbookIdProperty)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Returning True tells the base class to skip its per-property authorisation checks.
        ''' CanWriteProperty below still applies its own locks.
        ''' </summary>
        Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_TransactionNumberProperty.Name) _
                    AndAlso TransactionAutoNumber.UseAutoGenerator(GetType(Cashbook)) Then
                Return False
            End If

            If Not CreateCashbook Then
                If propertyName.Equals(_TransactionDateProperty.Name) _
                        OrElse propertyName.Equals(_ProcessCashbookProperty.Name) _
                        OrElse propertyName.Equals(_IncrementalReferenceProperty.Name) _
                        OrElse propertyName.Equals(_GroupReferenceProperty.Name) _
                        OrElse propertyName.Equals(_BankAccountProperty.Name) _
                        OrElse propertyName.Equals(_FirstReferenceNumberProperty.Name) _
                        OrElse propertyName.Equals(_TaxCodeProperty.Name) Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function


        ''' <summary>
        ''' Invalidates the built lists after edits. A change to any ordinary property clears both
        ''' lists. A change to TransactionList clears only SourceList, because the source is derived
        ''' from it. A change to SourceList clears nothing, so edits to the source items survive.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(propertyName As String)
            MyBase.OnPropertyChanged(propertyName)

            ' The TransactionList check must stay here. Without it, clearing TransactionList would
            ' fire this handler again and wipe the list that BuildTransactionList just set.
            If propertyName.Equals(_TransactionListProperty.Name) = False _
                 AndAlso propertyName.Equals(_SourceListProperty.Name) = False Then
                SetProperty(_TransactionListProperty, Nothing)
            End If

            If propertyName.Equals(_SourceListProperty.Name) = False Then
                SetProperty(_SourceListProperty, Nothing)
            End If

        End Sub

        ''' <summary>
        ''' Maps edits inside child items onto the owning list property, so OnPropertyChanged
        ''' applies the same invalidation. Editing a transaction item therefore discards SourceList,
        ''' while editing a source item leaves both lists intact.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)

            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is POSClearingWizardInfoList _
                    OrElse TypeOf e.ChildObject Is POSClearingWizardInfo Then
                PropertyHasChanged(_SourceListProperty.Name)
            End If


            If TypeOf e.ChildObject Is POSClearingWizardTransactionInfoList _
                    OrElse TypeOf e.ChildObject Is POSClearingWizardTransactionInfo Then
                PropertyHasChanged(_TransactionListProperty.Name)
            End If


        End Sub

        ''' <summary>
        ''' Registers the rules. The numeric priority arguments (5 and 2) make CSLA run those rules
        ''' after the default-priority ones, so the duplicate-number database check comes last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            '' =========================================== Business Rules for all cases

            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)

            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)

            ' Checks the chosen number against CashbookNumber in [cb].[Cashbook], so the wizard
            ' cannot post a number that is already in use.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.NoDuplicatesAllowed, _
               New Validation.CommonRules.NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[cb].[Cashbook]", "CashbookNumber", "CashbookId", Nothing), 5)

            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf ValidBankAccount, _BankAccountProperty, 2)
            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf ValidTaxCode, _TaxCodeProperty, 2)
            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf ValidFirstReferenceNumber, _FirstReferenceNumberProperty, 2)

            ' The same generic required-value rule is attached to each field that must be filled
            ' when a cashbook will be created. It reads the field by the rule's property name.
            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf ValueRequiredOnWhenCashbookCreated, _BankAccountProperty)
            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf ValueRequiredOnWhenCashbookCreated, _FirstReferenceNumberProperty)
            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf ValueRequiredOnWhenCashbookCreated, _GroupReferenceProperty)
            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf ValueRequiredOnWhenCashbookCreated, _TransactionNumberProperty)
            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf ValueRequiredOnWhenCashbookCreated, _TaxCodeProperty)
            ValidationRules.AddRule(Of POSClearingWizard)(AddressOf CreateCashbookChanged, _CreateCashbookProperty)

            ' When CreateCashbook changes, these dependencies re-run the rules of all five fields,
            ' so their errors appear or disappear together.
            ValidationRules.AddDependentProperty(_CreateCashbookProperty, _BankAccountProperty)
            ValidationRules.AddDependentProperty(_CreateCashbookProperty, _FirstReferenceNumberProperty)
            ValidationRules.AddDependentProperty(_CreateCashbookProperty, _GroupReferenceProperty)
            ValidationRules.AddDependentProperty(_CreateCashbookProperty, _TransactionNumberProperty)
            ValidationRules.AddDependentProperty(_CreateCashbookProperty, _TaxCodeProperty)

            ' Switching IncrementalReference re-runs ValidFirstReferenceNumber, whose result
            ' depends on the flag.
            ValidationRules.AddDependentProperty(_IncrementalReferenceProperty, _FirstReferenceNumberProperty)

        End Sub

        ''' <summary>
        ''' Checks are ordered, and the first failure sets the message and stops the rule. Reading
        ''' BankDetails here may fetch the detail record for the current BankAccount.
        ''' </summary>
        Private Overloads Shared Function ValidBankAccount(ByVal target As POSClearingWizard, _
           ByVal e As Csla.Validation.RuleArgs) As Boolean

            If Not target.CreateCashbook Then
                Return True
            End If

            If Not target.BankDetails.IsValid Then
                e.Description = "Bank Account is not valid"
                Return False
            End If

            If Not target.BankDetails.Active Then
                e.Description = "Bank Account is not active"
                Return False
            End If

            ' The account's currency must equal the company currency taken from
            ' UserDefaultManager.
            If target.BankDetails.Currency.Id <> UserDefaultManager.GetManager.CM.Currency.Id Then
                e.Description = "Bank Account cannot be a foreign currency account"
                Return False
            End If

            If target.BankDetails.IsCreditCard Then
                e.Description = "Credit cards cannot be used"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' The tax code must be valid, active, rated at 0 and have no base tax code (BaseTaxCode
        ''' equal to 0). Every posted line gets this tax code, so the clearing lines carry no tax.
        ''' </summary>
        Private Overloads Shared Function ValidTaxCode(ByVal target As POSClearingWizard, _
           ByVal e As Csla.Validation.RuleArgs) As Boolean

            If Not target.CreateCashbook Then
                Return True
            End If

            If Not target.TaxCodeDetails.IsValid Then
                e.Description = "Tax code is not valid"
                Return False
            End If

            If Not target.TaxCodeDetails.Active Then
                e.Description = "Tax code is not active"
                Return False
            End If

            If target.TaxCodeDetails.TaxRate <> 0 Then
                e.Description = "Tax code must have a 0% rate"
                Return False
            End If

            If target.TaxCodeDetails.BaseTaxCode <> 0 Then
                e.Description = "Tax code cannot have a base tax code"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Applies only when IncrementalReference is set, and then the last character must be
        ''' numeric. For example, "POS001" passes because "1" is numeric. "POS" fails, and an empty
        ''' or Nothing value fails before Last is called.
        ''' </summary>
        Private Overloads Shared Function ValidFirstReferenceNumber(ByVal target As POSClearingWizard, _
           ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.IncrementalReference Then

                If String.IsNullOrEmpty(target.FirstReferenceNumber) _
                        OrElse Not IsNumeric(target.FirstReferenceNumber.Last.ToString) Then
                    e.Description = "Last character must be numeric"
                    Return False
                End If

            End If

            Return True

        End Function

        ''' <summary>
        ''' Always passes when no cashbook will be created. Otherwise it reads the rule's property
        ''' late-bound through CallByName. It reuses the RequiredAttribute's own message and test,
        ''' so one method serves every field registered above.
        ''' </summary>
        Private Overloads Shared Function ValueRequiredOnWhenCashbookCreated(ByVal target As POSClearingWizard, _
        ByVal e As Csla.Validation.RuleArgs) As Boolean

            If Not target.CreateCashbook Then
                Return True
            End If

            Dim required As New Validation.RequiredAttribute()
            e.Description = required.ErrorMessage
            Return required.IsValid(CallByName(target, e.PropertyName, CallType.Get))

        End Function


        ''' <summary>
        ''' Copies CreateCashbook into ProcessCashbook, but only while RuleState is None.
        ''' LoadProperty sets the value without raising property-changed, so the built lists are not
        ''' cleared. The rule always returns True, so it never reports a broken rule.
        ''' </summary>
        Private Overloads Shared Function CreateCashbookChanged(ByVal target As POSClearingWizard, _
                                ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> Calvefen.Vision.Platform.Validation.ValidationRuleState.None Then Return True

            target.LoadProperty(_ProcessCashbookProperty, target.CreateCashbook)

            Return True

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Keeps construction inside the data portal, so DataPortal_Create always sets the
        ''' defaults.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Throws SecurityException when CanAccess fails; otherwise it creates a new wizard through
        ''' the data portal.
        ''' </summary>
        Public Shared Function GetObject() As POSClearingWizard

            If Not CanAccess() Then Throw New System.Security.SecurityException( _
                    String.Format("User not authorised to {0} a {1}", "Edit", GetType(POSClearingWizard).Name))

            Return DataPortal.Create(Of POSClearingWizard)()

        End Function

        ''' <summary>
        ''' Invalidates the DefaultManager first, so NonTaxableTaxCode is read fresh rather than
        ''' from a cached value. LoadProperty is used throughout, which avoids the OnPropertyChanged
        ''' list clearing and the change notifications while defaults are filled.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            DefaultManager.GetManager.Invalidate()

            ' Both the posting date and the filter date start at the user's system date.
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            LoadProperty(_FilterDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_TaxCodeProperty, DefaultManager.GetManager.GL.NonTaxableTaxCode)

            LoadProperty(_FirstReferenceNumberProperty, String.Empty)
            LoadProperty(_GroupReferenceProperty, String.Empty)

            ' New wizards default to creating and processing a cashbook. This enables every rule
            ' guarded by CreateCashbook.
            LoadProperty(_CreateCashbookProperty, True)
            LoadProperty(_ProcessCashbookProperty, True)

            LoadProperty(_UsersProperty, "-2")
            LoadProperty(_MachineNamesProperty, "-2")
            LoadProperty(_PaymentTypesProperty, "-2")

            ' With auto-numbering on, TransactionNumber shows the generator's default text.
            ' CanWriteProperty keeps it read-only.
            If TransactionAutoNumber.UseAutoGenerator(GetType(Cashbook)) Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
            End If

            MyBase.DataPortal_Create()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' CSLA wraps the whole insert in a TransactionScope with a 300-second timeout. The
        ''' cashbook save or process and the child updates therefore commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 300)> Protected Overrides Sub DataPortal_Insert()

            Using ctx = GetCompanyManager(ConnectionType.Platform)

                If CreateCashbook Then

                    ' Creates a fresh Cashbook. Its header fields come from this wizard, and its
                    ' lines from SourceList.
                    Dim cashbookTransaction = Cashbook.GetObject(Nothing, 0, True, False)

                    cashbookTransaction.BankAccount = BankAccount
                    cashbookTransaction.OffsetMethod = Core.Enumerations.OffsetMethod.ByTransaction
                    cashbookTransaction.Description = "POS Clearing Wizard"
                    cashbookTransaction.DefaultGroupReference = GroupReference

                    ' The wizard's number is copied only when the cashbook allows it. When
                    ' auto-numbering locks the property, the cashbook keeps its generated number.
                    If cashbookTransaction.CanWriteProperty("TransactionNumber") Then
                        cashbookTransaction.TransactionNumber = TransactionNumber
                    End If

                    ' Each source item becomes one GL line. They all share TransactionDate and
                    ' TaxCode, and take their account, group reference and reference from the
                    ' item.
                    For Each item As POSClearingWizardInfo In SourceList

                        Dim transactionLine = cashbookTransaction.Lines.AddNew(Core.Enumerations.CashbookTransactionLineType.GL)
                        transactionLine.Account = item.GeneralLedgerAccount
                        transactionLine.Description = "POS Clearing Wizard"
                        transactionLine.GroupReference = item.GroupReference
                        transactionLine.Reference = item.Reference
                        transactionLine.TransactionDate = TransactionDate
                        transactionLine.TaxCode = TaxCode

                        ' The sign of Amount chooses the column. For example, 150 gives Deposit
                        ' 150 and Payment 0, and -40 gives Deposit 0 and Payment 40. An amount of
                        ' 0 leaves both at 0.
                        transactionLine.Deposit = If(item.Amount >= 0, item.Amount, 0)
                        transactionLine.Payment = If(item.Amount < 0, Math.Abs(item.Amount), 0)
                        ' A non-blank item payee replaces the line's default payee. For every type
                        ' except Cheque, the next step then overwrites it with a fixed label.
                        transactionLine.Payee = If(String.IsNullOrWhiteSpace(item.Payee), transactionLine.Payee, item.Payee)

                        If item.PaymentType <> Platform.Core.Enumerations.PayProcessDefaultAccountType.Cheque Then
                            transactionLine.Payee = "POS Clearing Wizard"
                        End If

                        ' Only deposits are flagged. A Cash deposit sets Cash. A Cheque deposit
                        ' sets Cheque and copies the cheque and bank details. Payments of either
                        ' type get neither flag.
                        If item.PaymentType = Platform.Core.Enumerations.PayProcessDefaultAccountType.Cash AndAlso transactionLine.Deposit <> 0 Then
                            transactionLine.Cash = True
                        ElseIf item.PaymentType = Platform.Core.Enumerations.PayProcessDefaultAccountType.Cheque AndAlso transactionLine.Deposit <> 0 Then
                            transactionLine.Cheque = True
                            transactionLine.ChequeNumber = item.ChequeNumber
                            transactionLine.BankAccountAccountNumber = item.BankAccountNumber
                            transactionLine.BankAccountBankBranchNumber = item.BankBranchNumber
                        End If

                    Next

                    ' Process and Save both return a new instance, so the variable is reassigned.
                    ' CashbookId then reads the id from the saved copy.
                    If ProcessCashbook Then
                        cashbookTransaction = CType(CType(cashbookTransaction, Core.Transaction.ITransaction).Process(), Cashbook)
                    Else
                        cashbookTransaction = cashbookTransaction.Save()
                    End If

                    LoadProperty(_CashbookIdProperty, cashbookTransaction.Id)

                End If

                ' Sets SourceList to Nothing before UpdateChildren, so the update does not reach
                ' the source items. The remaining child data, such as TransactionList, is still
                ' updated.
                LoadProperty(_SourceListProperty, Nothing)
                FieldManager.UpdateChildren(Me)


            End Using

        End Sub

#End Region

#Region " Clone Methods "

        ''' <summary>
        ''' Drops the records that are not included from TransactionList before the base clone runs.
        ''' </summary>
        Protected Overrides Sub OnBeforeClone()

            MyBase.OnBeforeClone()
            TransactionList.RemoveNonIncludedRecords()

        End Sub

#End Region

        ''' <summary>
        ''' Fetches the transactions for FilterDate, Users and PaymentTypes. Assigning the list
        ''' through SetProperty fires OnPropertyChanged, which clears SourceList, so BuildSourceList
        ''' must be called after this method.
        ''' </summary>
        Public Sub BuildTransactionList()

            SetProperty(_TransactionListProperty, POSClearingWizardTransactionInfoList.GetList(FilterDate, Users, PaymentTypes))

        End Sub

        ''' <summary>
        ''' Derives the clearing lines from the current TransactionList and passes this wizard along
        ''' to GetList. It is assigned through SetProperty, so OnPropertyChanged leaves
        ''' TransactionList intact.
        ''' </summary>
        Public Sub BuildSourceList()

            SetProperty(_SourceListProperty, POSClearingWizardInfoList.GetList(TransactionList, Me))

        End Sub


        ''' <summary>
        ''' The fixed description returned through ILockableObject.
        ''' </summary>
        Private ReadOnly Property Description As String Implements Core.ILockableObject.Description
            Get
                Return "Clearing Wizard"
            End Get
        End Property

        ''' <summary>
        ''' Exposes the wizard's Id to ILockableObject under a separate private name, because the
        ''' public Id is already used by the base-class override.
        ''' </summary>
        Private ReadOnly Property ILockableObjectId As Integer Implements Core.ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

    End Class


End Namespace
