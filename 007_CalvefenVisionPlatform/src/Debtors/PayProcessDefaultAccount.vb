' Holds one default payment method for debtor pay-and-process: its payment type, posting account,
' optional surcharge with its clearing account, currency, active flag and sort order. It is a CSLA
' child object: DataPortal.FetchChild builds it from a reader row, and inserts, updates and
' deletes go through stored procedures in the dr schema. The payment type drives most behaviour.
' CanWriteProperty locks fields that do not apply to the type, PaymentTypeChanged clears them
' under BypassPropertyChecks, and several rules look at the sibling rows in the parent
' PayProcessDefaultAccountList to keep descriptions unique and allow one active method per
' single-use type.
Imports Csla
Imports Csla.Data
Imports Csla.Validation

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common

Namespace Debtors

#Region " PayProcessDefaultAccount "

    <Serializable()> _
    Public Class PayProcessDefaultAccount
        Inherits CalvefenGeneralBusinessBase(Of PayProcessDefaultAccount)

#Region " Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' Read-only to callers; set only through LoadProperty in Child_Create, Child_Fetch and
        ''' after the merge procedure returns the stored key in DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Besides the Required and 25-character attributes, CheckDuplicates rejects a description
        ''' already used by another row in the same parent list.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets or sets the Description.
        ''' </summary>
        <Required(), StringLength(25)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The setter passes SuppressException, so when CanWriteProperty denies the write (Account
        ''' and Deposit types) the assignment is silently skipped instead of throwing.
        ''' </summary>
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountId)
        ''' <summary>
        ''' Gets or sets the Account Id.
        ''' </summary>
        Public Property AccountId() As Integer
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AccountIdProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        ''' <summary>
        ''' A change here triggers PaymentTypeChanged and, through the dependent-property link,
        ''' re-runs every AccountId rule.
        ''' </summary>
        Friend Shared ReadOnly _PaymentTypeProperty As PropertyInfo(Of Enumerations.PayProcessDefaultAccountType) = RegisterProperty(Of Enumerations.PayProcessDefaultAccountType)(Function(c) c.PaymentType)
        ''' <summary>
        ''' Gets or sets the Payment Type.
        ''' </summary>
        <Required()> _
        Public Property PaymentType() As Enumerations.PayProcessDefaultAccountType
            Get
                Return GetProperty(_PaymentTypeProperty)
            End Get
            Set(ByVal value As Enumerations.PayProcessDefaultAccountType)
                SetProperty(_PaymentTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        ''' <summary>
        ''' Gets or sets the Active status.
        ''' </summary>
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writes are silently ignored for Account, GiftCard and Deposit types, because the setter
        ''' suppresses the denial from CanWriteProperty.
        ''' </summary>
        Private Shared ReadOnly _SurchargePercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SurchargePercentage)
        ''' <summary>
        ''' Gets or sets the Surcharge Percentage.
        ''' </summary>
        <Range(0, 100)> _
        Public Property SurchargePercentage() As Decimal
            Get
                Return GetProperty(_SurchargePercentageProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_SurchargePercentageProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        ''' <summary>
        ''' Required only when SurchargePercentage is above zero; writes are suppressed for the same
        ''' types as the percentage.
        ''' </summary>
        Private Shared ReadOnly _SurchargeClearingAccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SurchargeClearingAccountId)
        ''' <summary>
        ''' Gets or sets the Surcharge Clearing Account Id.
        ''' </summary>
        Public Property SurchargeClearingAccountId() As Integer
            Get
                Return GetProperty(_SurchargeClearingAccountIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SurchargeClearingAccountIdProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to the company's base currency on create, and CheckCurrencyIsBase rejects any
        ''' other value.
        ''' </summary>
        Private Shared ReadOnly _CurrencyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CurrencyId)
        ''' <summary>
        ''' Gets or sets the Currency Id.
        ''' </summary>
        <Required()> _
        Public Property CurrencyId() As Integer
            Get
                Return GetProperty(_CurrencyIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CurrencyIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)
        ''' <summary>
        ''' Gets or sets the Sort Order.
        ''' </summary>
        <PositiveRange()> _
        Public Property SortOrder() As Integer
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PaymentTypeChanged forces this to False for the Account type; CanWriteProperty does not
        ''' lock it.
        ''' </summary>
        Private Shared ReadOnly _PluginRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PluginRequired)
        Public Property PluginRequired() As Boolean
            Get
                Return GetProperty(_PluginRequiredProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_PluginRequiredProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Account, gift card and deposit payments carry no surcharge.
        ''' </summary>
        Private ReadOnly Property CarriesNoSurcharge As Boolean
            Get
                ' Shared by CanWriteProperty and PaymentTypeChanged, so the locked fields and the
                ' cleared fields always follow the same three types.
                Return PaymentType = Enumerations.PayProcessDefaultAccountType.Account OrElse PaymentType = Enumerations.PayProcessDefaultAccountType.GiftCard OrElse PaymentType = Enumerations.PayProcessDefaultAccountType.Deposit
            End Get
        End Property

        ''' <summary>
        ''' Adds type-based locks on top of the base authorization. For GiftCard only the two
        ''' surcharge fields are locked. For Account and Deposit, AccountId is locked as well. Every
        ''' other property, and every property for other types, falls through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If CarriesNoSurcharge Then
                If propertyName.Equals(_SurchargeClearingAccountIdProperty.Name) OrElse propertyName.Equals(_SurchargePercentageProperty.Name) Then
                    Return False

                ElseIf propertyName.Equals(_AccountIdProperty.Name) AndAlso (PaymentType <> Enumerations.PayProcessDefaultAccountType.GiftCard) Then
                    Return False

                End If
            End If

            ' Reached when no lock above applies, so the normal authorization rules still decide.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Lower priority numbers run first in CSLA, so the priority-1 checks run before
        ''' PaymentTypeChanged at priority 5 and the priority-2 warnings.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Registered with the default priority, so whether an account is needed is decided
            ' before the other account checks.
            ValidationRules.AddRule(Of PayProcessDefaultAccount)(AddressOf AccountRequired, _AccountIdProperty)
            ValidationRules.AddRule(Of PayProcessDefaultAccount)(AddressOf CheckCurrencyIsBase, _CurrencyIdProperty, 1)
            ValidationRules.AddRule(Of PayProcessDefaultAccount)(AddressOf OwnCurrencyBankAccountsOnly, _AccountIdProperty, 1)
            ValidationRules.AddRule(Of PayProcessDefaultAccount)(AddressOf CheckDuplicates, _DescriptionProperty, 1)
            ValidationRules.AddRule(Of PayProcessDefaultAccount)(AddressOf SinglePaymentMethod, _PaymentTypeProperty, 1)
            ValidationRules.AddRule(Of PayProcessDefaultAccount)(AddressOf SurchargeAccountRequired, _SurchargeClearingAccountIdProperty, 1)
            ' This general ledger check applies to every payment type and only demands automatic
            ' postings; AccountRequired adds RequireAccount for the types that need one.
            ValidationRules.AddRule(Of Object, Validation.CommonRules.ValidGeneralLedgerAccountArgs)(AddressOf Validation.CommonRules.ValidGeneralLedgerAccount, New Validation.CommonRules.ValidGeneralLedgerAccountArgs(_AccountIdProperty) With {.RequireAllowAutomaticPostings = True})

            ' Priority 5 runs this after the uniqueness check on the same property, once the other
            ' priority-1 rules have had their turn.
            ValidationRules.AddRule(Of PayProcessDefaultAccount)(AddressOf PaymentTypeChanged, _PaymentTypeProperty, 5)

            ' if payment type changes require uniqueness recheck - must appear after the payment type rule.
            ValidationRules.AddDependentProperty(_PaymentTypeProperty, _AccountIdProperty)
            ' Changing the percentage re-runs SurchargeAccountRequired and
            ' SurchargeAccountWarning, because whether a clearing account is needed depends on the
            ' percentage.
            ValidationRules.AddDependentProperty(_SurchargePercentageProperty, _SurchargeClearingAccountIdProperty)

            ' Priority 2 places these warning-level checks after the hard rules on the same
            ' properties.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.BalanceSheetAccountWarning, _AccountIdProperty, 2)
            ValidationRules.AddRule(Of PayProcessDefaultAccount)(AddressOf SurchargeAccountWarning, _SurchargeClearingAccountIdProperty, 2)

        End Sub

        ''' <summary>
        ''' Runs side effects on a type change rather than validating, so it always returns True and
        ''' never breaks the object.
        ''' </summary>
        Private Shared Function PaymentTypeChanged(ByVal target As PayProcessDefaultAccount, ByVal e As RuleArgs) As Boolean

            ' Skips the side effects whenever rules are being checked in any other state, such as
            ' the state passed to CheckRules at the end of this method, which stops the clearing
            ' below from re-running inside its own recheck.
            If target.RuleState <> ValidationRuleState.NotValidating Then Return True

            ' Only unsaved rows get a description generated from the enum member name, so the
            ' user's wording on stored rows is kept. A new row switched to Cash gets the friendly
            ' form of "Cash".
            If target.IsNew Then
                target.Description = [Enum].GetName(GetType(Enumerations.PayProcessDefaultAccountType), target.PaymentType).ToFriendlyName
            End If

            ' Types that can carry a surcharge keep their existing field values.
            If Not target.CarriesNoSurcharge Then Return True

            ' clear properties for account, gift card and deposit types
            Using target.BypassPropertyChecks
                target.SurchargePercentage = 0
                target.SurchargeClearingAccountId = 0
                ' GiftCard keeps its account, since only its surcharge fields are locked.
                If target.PaymentType <> Enumerations.PayProcessDefaultAccountType.GiftCard Then target.AccountId = 0
                If target.PaymentType = Enumerations.PayProcessDefaultAccountType.Account Then target.PluginRequired = False
            End Using

            ' force recheck of every rule when payment type changes
            target.CheckRules(ValidationRuleState.OnFetch)
            Return True

        End Function

        ''' <summary>
        ''' The base currency comes from UserDefaultManager.GetManager.CM.Currency, the same source
        ''' Child_Create uses for the default, so new rows pass unless the currency is changed.
        ''' </summary>
        Private Shared Function CheckCurrencyIsBase(ByVal target As PayProcessDefaultAccount, e As RuleArgs) As Boolean
            ' can only define payment methods for base currency (for now)

            If UserDefaultManager.GetManager.CM.Currency.Id <> target.CurrencyId Then
                e.Description = "Only base currency payment types can be defined"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Only accounts that load as valid bank account details are checked, and credit card
        ''' accounts are exempt. Any other valid bank account must be in base currency. An AccountId
        ''' that is not a bank account makes IsValid false and passes.
        ''' </summary>
        Private Shared Function OwnCurrencyBankAccountsOnly(ByVal target As PayProcessDefaultAccount, ByVal e As RuleArgs) As Boolean

            Dim bai As BankAccountDetailInfo = BankAccountDetailInfo.GetObject(target.AccountId)
            If bai.IsValid AndAlso Not bai.IsCreditCard AndAlso Not bai.Currency.IsBaseCurrency Then
                e.Description = "Bank accounts must be own currency."
                Return False
            End If
            bai = Nothing

            Return True

        End Function

        ''' <summary>
        ''' Compares against every row in the parent list except the one with the same Id, so the
        ''' target never matches itself. With no parent, such as a detached object, the check
        ''' passes.
        ''' </summary>
        Private Shared Function CheckDuplicates(ByVal target As PayProcessDefaultAccount, ByVal e As RuleArgs) As Boolean

            If target.Parent IsNot Nothing Then
                Dim ppdal As PayProcessDefaultAccountList = CType(target.Parent, PayProcessDefaultAccountList)
                ' The comparison is an exact string equality, so "Cash" and "cash" count as
                ' different descriptions.
                If ppdal.Any(Function(o) o.Description = target.Description AndAlso o.Id <> target.Id) Then
                    e.Description = "Duplicate descriptions are not allowed"
                    Return False
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Cash, Cheque, Account, Deposit and GiftCard each allow one active row in the parent
        ''' list; other types are not limited here. The count includes the target itself when it is
        ''' active, so two active Cash rows give a count of 2 and both rows break.
        ''' </summary>
        Private Shared Function SinglePaymentMethod(ByVal target As PayProcessDefaultAccount, ByVal e As RuleArgs) As Boolean

            If target.Parent IsNot Nothing Then

                If target.PaymentType = Enumerations.PayProcessDefaultAccountType.Cash Then
                    Dim ppdal As PayProcessDefaultAccountList = CType(target.Parent, PayProcessDefaultAccountList)
                    ' The active filter means an inactive duplicate does not count, so
                    ' deactivating one of two Cash rows leaves a count of 1. The count is taken
                    ' over the active rows even when the target itself is inactive.
                    If ppdal.Where(Function(o) CInt(o.PaymentType) = Enumerations.PayProcessDefaultAccountType.Cash AndAlso o.IsActive).Count > 1 Then
                        e.Description = "Only a single active cash method may be defined"
                        Return False
                    End If
                End If

                If target.PaymentType = Enumerations.PayProcessDefaultAccountType.Cheque Then
                    Dim ppdal As PayProcessDefaultAccountList = CType(target.Parent, PayProcessDefaultAccountList)
                    If ppdal.Where(Function(o) CInt(o.PaymentType) = Enumerations.PayProcessDefaultAccountType.Cheque AndAlso o.IsActive).Count > 1 Then
                        e.Description = "Only a single active cheque method may be defined"
                        Return False
                    End If
                End If

                If target.PaymentType = Enumerations.PayProcessDefaultAccountType.Account Then
                    Dim ppdal As PayProcessDefaultAccountList = CType(target.Parent, PayProcessDefaultAccountList)
                    If ppdal.Where(Function(o) CInt(o.PaymentType) = Enumerations.PayProcessDefaultAccountType.Account AndAlso o.IsActive).Count > 1 Then
                        e.Description = "Only a single account method may be defined"
                        Return False
                    End If
                End If

                If target.PaymentType = Enumerations.PayProcessDefaultAccountType.Deposit Then
                    Dim ppdal As PayProcessDefaultAccountList = CType(target.Parent, PayProcessDefaultAccountList)
                    If ppdal.Where(Function(o) CInt(o.PaymentType) = Enumerations.PayProcessDefaultAccountType.Deposit AndAlso o.IsActive).Count > 1 Then
                        e.Description = "Only a single deposit method may be defined"
                        Return False
                    End If
                End If

                If target.PaymentType = Enumerations.PayProcessDefaultAccountType.GiftCard Then
                    Dim ppdal As PayProcessDefaultAccountList = CType(target.Parent, PayProcessDefaultAccountList)
                    If ppdal.Where(Function(o) CInt(o.PaymentType) = Enumerations.PayProcessDefaultAccountType.GiftCard AndAlso o.IsActive).Count > 1 Then
                        e.Description = "Only a single gift card method may be defined"
                        Return False
                    End If
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Account and Deposit types have AccountId cleared and locked, so requiring one would make
        ''' them invalid. Every other type needs a real general ledger account that allows automatic
        ''' postings.
        ''' </summary>
        Private Shared Function AccountRequired(ByVal target As PayProcessDefaultAccount, ByVal e As RuleArgs) As Boolean

            ' don't require account if account uses deposit debtor code
            If target.PaymentType = Enumerations.PayProcessDefaultAccountType.Account OrElse
               target.PaymentType = Enumerations.PayProcessDefaultAccountType.Deposit Then
                Return True
            End If

            Dim args As New Validation.CommonRules.ValidGeneralLedgerAccountArgs(_AccountIdProperty) With {
                .RequireAllowAutomaticPostings = True,
                .RequireAccount = True
            }
            ' The shared rule reports through its own args object, so its description and severity
            ' are copied into e for the broken rule to carry the right message and level.
            Dim result As Boolean = Validation.CommonRules.ValidGeneralLedgerAccount(target, args)
            e.Description = args.Description
            e.Severity = args.Severity
            Return result

        End Function

        ''' <summary>
        ''' A percentage of zero or less needs no clearing account. Any positive value, such as 2.5,
        ''' requires one that allows automatic postings.
        ''' </summary>
        Private Shared Function SurchargeAccountRequired(ByVal target As PayProcessDefaultAccount, ByVal e As RuleArgs) As Boolean

            ' don't require account if no surcharge applied
            If target.SurchargePercentage <= 0 Then Return True

            Dim args As New Validation.CommonRules.ValidGeneralLedgerAccountArgs(_SurchargeClearingAccountIdProperty) With {
                .RequireAllowAutomaticPostings = True,
                .RequireAccount = True
            }
            Dim result As Boolean = Validation.CommonRules.ValidGeneralLedgerAccount(target, args)
            e.Description = args.Description
            e.Severity = args.Severity
            Return result

        End Function

        ''' <summary>
        ''' Adds the profit-and-loss warning on the clearing account only while a surcharge is set;
        ''' with a zero percentage the rule always passes.
        ''' </summary>
        Private Shared Function SurchargeAccountWarning(ByVal target As PayProcessDefaultAccount, ByVal e As RuleArgs) As Boolean

            If e.PropertyName.Equals(_SurchargeClearingAccountIdProperty.Name) AndAlso target.SurchargePercentage <> 0 Then
                Return Validation.CommonRules.ProfitAndLossAccountWarning(target, e)
            End If

            Return True

        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so instances come only from the data portal (Child_Create, or GetObject through
        ''' FetchChild). Turning off IEditableObject stops data binding from driving the BeginEdit
        ''' and CancelEdit cycle on this child.
        ''' </summary>
        Private Sub New()
            ' require use of factory method
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Reads the current row of dr through Child_Fetch; the caller positions the reader on the
        ''' row first.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As PayProcessDefaultAccount
            Return DataPortal.FetchChild(Of PayProcessDefaultAccount)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' New rows start active, as EFTPOS, and in the base currency, so CheckCurrencyIsBase
        ''' passes. The default type can carry a surcharge, so no fields start locked. Properties
        ''' are loaded before the base Child_Create runs.
        ''' </summary>
        Protected Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_PaymentTypeProperty, Enumerations.PayProcessDefaultAccountType.EFTPOS)
            LoadProperty(_CurrencyIdProperty, UserDefaultManager.GetManager.CM.Currency.Id)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Values are loaded with LoadProperty, so no setter locks or property-change rules fire.
        ''' The single CheckRules call at the end then validates the complete row, including the
        ''' rules that read sibling rows.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("PayProcessDefaultId"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_AccountIdProperty, edr.GetInteger("AccountId"))
            ' The stored integer is loaded into the enum-typed property.
            LoadProperty(_PaymentTypeProperty, edr.GetInteger("PaymentType"))
            LoadProperty(_SurchargeClearingAccountIdProperty, edr.GetInteger("SurchargeClearingAccountId"))
            LoadProperty(_SurchargePercentageProperty, edr.GetDecimal("SurchargePercentage"))
            LoadProperty(_PluginRequiredProperty, edr.GetBoolean("PluginRequired"))
            LoadProperty(_CurrencyIdProperty, edr.GetInteger("CurrencyId"))
            LoadProperty(_IsActiveProperty, edr.GetBoolean("IsActive"))
            LoadProperty(_SortOrderProperty, edr.GetInteger("SortOrder"))
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Insert and update share one merge procedure, which decides from the passed key whether
        ''' to add or change the row.
        ''' </summary>
        Private Sub Child_Insert()
            DoInsertUpdate()
        End Sub

        Private Sub Child_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Deleting a row that transactions were posted against is refused with an exception, which
        ''' stops the child save. Otherwise the row is removed by its key.
        ''' </summary>
        Private Sub Child_DeleteSelf()

            If HasTransactionsRule.TransactionsExist(GetType(PayProcessDefaultAccount), Id) Then
                Throw New InvalidOperationException(String.Format("Cannot remove the Pay & Process Default Account '{0}' because transactions have been posted using it.", Description))
            Else
                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[dr].[deletePayProcessDefault]"
                        ' ReadProperty avoids the authorization check the public Id getter would
                        ' make.
                        cmd.Parameters.AddWithValue("@PayProcessDefaultId", ReadProperty(_IdProperty))
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            End If

        End Sub

        ''' <summary>
        ''' Sends every field to the merge procedure and reads back the key it assigns. The key is
        ''' sent as an input/output parameter holding the current Id, and the value returned is
        ''' loaded back into Id.
        ''' </summary>
        Private Sub DoInsertUpdate()

            ' sql command with inputoutput value
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergePayProcessDefault]"

                    Dim paramId As New SqlClient.SqlParameter("@PayProcessDefaultId", SqlDbType.Int)
                    paramId.Direction = ParameterDirection.InputOutput
                    paramId.Value = Id

                    ' The getters below go through property checks; bypass lets the save read
                    ' every field whatever the current authorization allows.
                    Using BypassPropertyChecks

                        cmd.Parameters.Add(paramId)
                        cmd.Parameters.AddWithValue("@Description", Description)
                        cmd.Parameters.AddWithValue("@AccountId", AccountId)
                        ' PaymentType is passed as the enum value; the stored value is read back
                        ' as an integer in Child_Fetch.
                        cmd.Parameters.AddWithValue("@PaymentType", PaymentType)
                        cmd.Parameters.AddWithValue("@IsActive", IsActive)
                        cmd.Parameters.AddWithValue("@SurchargePercentage", SurchargePercentage)
                        cmd.Parameters.AddWithValue("@SurchargeClearingAccountId", SurchargeClearingAccountId)
                        cmd.Parameters.AddWithValue("@CurrencyId", CurrencyId)
                        cmd.Parameters.AddWithValue("@SortOrder", SortOrder)
                        cmd.Parameters.AddWithValue("@PluginRequired", PluginRequired)

                        cmd.ExecuteNonQuery()
                        ' Reloading the key after the call means a newly inserted row keeps the
                        ' key the procedure returned, and later updates and deletes use it.
                        LoadProperty(_IdProperty, Convert.ToInt32(paramId.Value))

                    End Using
                End Using
            End Using

        End Sub

#End Region

    End Class

#End Region

End Namespace
