' Holds the bank details attached to a general ledger account as a CSLA child object that the
' parent Account creates, fetches, saves and deletes through the data portal child methods.
' GetObject chooses between Child_Create and Child_Fetch. Both paths run OnCreate, which loads
' AccountTypeDetails and CurrencyDetails. Those two lookups drive the validation rules and
' CanWriteProperty: base account types must use the base currency with no valuation method, and
' foreign ones the reverse. Saving sends every field to one stored procedure for both insert and
' update, keyed by the parent account's Id.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Csla

Namespace GeneralLedger

<Serializable()> Public Class BankAccount : Inherits Core.CalvefenGeneralBusinessBase(Of BankAccount) : Implements IBankAccount

    ''' <summary>
    ''' Values are 0 to 3 in declaration order, so NotApplicable is 0; Child_Fetch casts the stored
    ''' MethodId integer straight to this enum and DoInsertUpdate writes it back with CInt, so
    ''' reordering members changes stored meaning.
    ''' </summary>
    Public Enum CurrencyValuationMethod As Integer
        NotApplicable
        Buy
        Sell
        Average
    End Enum

#Region " Business Methods "

#Region " State Fields "

#End Region

#Region " Properties and Methods "

    Public Overrides ReadOnly Property Id As Integer Implements IHasId.Id
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The Bank name
    ''' </summary>
    <StringLength(50)>
    Public Property BankName() As String Implements IBankAccount.BankName
        Get
            Return GetProperty(_BankNameProperty)
        End Get
        Set(value As String)
            SetProperty(_BankNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' RegisterProperty takes the property name from the lambda, and Child_Fetch builds its SQL
    ''' column names from these Name values, so renaming a property also renames the column it
    ''' reads.
    ''' </summary>
    Private Shared ReadOnly _BankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankName)

    ''' <summary>
    ''' The Branch name
    ''' </summary>
    <StringLength(50)>
    Public Property BranchName() As String Implements IBankAccount.BranchName
        Get
            Return GetProperty(_BranchNameProperty)
        End Get
        Set(value As String)
            SetProperty(_BranchNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BranchName)

    ''' <summary>
    ''' The Bank branch number
    ''' </summary>
    <StringLength(25)>
    Public Property BankBranchNumber() As String Implements IBankAccount.BankBranchNumber
        Get
            Return GetProperty(_BankBranchNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_BankBranchNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankBranchNumber)

    ''' <summary>
    ''' The Account number
    ''' </summary>
    <RegularExpression(RegExPatterns.AccountNumber)>
    <StringLength(25)>
    Public Property AccountNumber() As String Implements IBankAccount.AccountNumber
        Get
            Return GetProperty(_AccountNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_AccountNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)

    ''' <summary>
    ''' The Account name
    ''' </summary>
    <StringLength(50)>
    Public Property AccountName() As String Implements IBankAccount.AccountName
        Get
            Return GetProperty(_AccountNameProperty)
        End Get
        Set(value As String)
            SetProperty(_AccountNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountName)

    ''' <summary>
    ''' Checked by two rules: BankUserNumberValidation warns when it is empty for Australian base
    ''' bank accounts, and BankUserNumberIsValid rejects any non-digit content.
    ''' </summary>
    <StringLength(6)>
    Public Property BankUserNumber() As String
        Get
            Return GetProperty(_BankUserNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_BankUserNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankUserNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankUserNumber)

    ''' <summary>
    ''' Currency for the bank account
    ''' </summary>
    <Required>
    Public Property Currency() As Integer
        Get
            Return GetProperty(_CurrencyProperty)
        End Get
        Set(value As Integer)
            SetProperty(_CurrencyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Persisted as column CurrencyId; a new base-type account starts at 1 and a foreign one at 0
    ''' (Nothing for an Integer).
    ''' </summary>
    Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)

    ''' <summary>
    ''' Currency valuation for the bank account
    ''' </summary>
    <Required>
    Public Property CurrencyValuation As CurrencyValuationMethod
        Get
            Return GetProperty(_CurrencyValuationProperty)
        End Get
        Set(value As CurrencyValuationMethod)
            SetProperty(_CurrencyValuationProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Persisted as CurrencyValuationMethodId, but DoInsertUpdate always writes 0 for a base
    ''' currency whatever this holds.
    ''' </summary>
    Private Shared ReadOnly _CurrencyValuationProperty As PropertyInfo(Of CurrencyValuationMethod) = RegisterProperty(Of CurrencyValuationMethod)(Function(c) c.CurrencyValuation)

    <StringLength(15)> Public Property BankShortCode As String
        Get
            Return GetProperty(_BankShortCodeProperty)
        End Get
        Set(value As String)
            SetProperty(_BankShortCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankShortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankShortCode)

    ''' <summary>
    ''' Format of the general ledger bank file that is used for the direct payments to suppliers
    ''' </summary>
    Public Property FileLayout As Integer Implements IBankAccount.FileLayout
        Get
            Return GetProperty(_FileLayoutProperty)
        End Get
        Set(value As Integer)
            SetProperty(_FileLayoutProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Persisted as BankLayoutId; 0 means no layout chosen, which BankLayoutValidation warns about
    ''' for Australian base bank accounts.
    ''' </summary>
    Private Shared ReadOnly _FileLayoutProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FileLayout)

    ''' <summary>
    ''' Read-only cache of the currency lookup for Currency; it goes stale when Currency changes
    ''' until CurrencyIsValid, OnCreate or Child_Fetch reloads it.
    ''' </summary>
    Private ReadOnly Property CurrencyDetails As Platform.Common.CurrencyDetailInfo
        Get
            Return GetProperty(_CurrencyDetailsProperty)
        End Get
    End Property

    Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of Platform.Common.CurrencyDetailInfo) = RegisterProperty(Of Platform.Common.CurrencyDetailInfo)(Function(c) c.CurrencyDetails)

    ''' <summary>
    ''' Loaded only from the accountType passed to OnCreate or Child_Fetch and never changed
    ''' afterwards, so it reflects the type the object was obtained with.
    ''' </summary>
    Private ReadOnly Property AccountTypeDetails As AccountTypeDetailInfo
        Get
            Return GetProperty(_AccountTypeDetailsProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountTypeDetailsProperty As PropertyInfo(Of AccountTypeDetailInfo) = RegisterProperty(Of AccountTypeDetailInfo)(Function(c) c.AccountTypeDetails)

    ''' <summary>
    ''' IBAN field for bank account 
    ''' </summary>
    <StringLength(34)>
    Public Property IBAN As String
        Get
            Return GetProperty(_IBANProperty)
        End Get
        Set(value As String)
            SetProperty(_IBANProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IBAN)


    ''' <summary>
    ''' SWIFT field.
    ''' </summary>
    <StringLength(11)>
    Public Property SWIFT As String
        Get
            Return GetProperty(_SWIFTProperty)
        End Get
        Set(value As String)
            SetProperty(_SWIFTProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SWIFT)

    ''' <summary>
    ''' Exposes CSLA's protected MarkDeleted to code in the same assembly so a holder can flag this
    ''' child for Child_DeleteSelf on the next save.
    ''' </summary>
    Friend Sub MarkAsDeleted()
        MarkDeleted()
    End Sub

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Each block decides one group of properties and returns early; any property not caught by a
    ''' block falls through to the base class check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        ' Currency and valuation are only locked when a parent exists, because the posting check
        ' below needs the parent Account's Id.
        If propertyName.Equals(_CurrencyProperty.Name) OrElse propertyName.Equals(_CurrencyValuationProperty.Name) Then
            If Parent IsNot Nothing Then
                ' A base account type with the base currency is fixed, since the currency rules
                ' allow no other combination for it.
                If AccountTypeDetails.IsBase AndAlso CurrencyDetails.IsBaseCurrency Then
                    Return False
                ElseIf Not AccountTypeDetails.IsBase AndAlso CurrencyDetails.IsValid AndAlso Not CurrencyDetails.IsBaseCurrency Then

                    ' A foreign account with a valid foreign currency stays editable only while
                    ' [trn].PostGL has no row for the parent account; one posting makes both
                    ' properties read-only. Any other combination falls through to the later
                    ' checks.
                    Return Not ScalarCommand.Execute(Of Boolean)("SELECT TOP 1 CAST(1 AS BIT) AS HasRecord FROM [trn].PostGL WHERE AccountId = @AccountId", "@AccountId", CType(Parent, Account).Id)
                End If
            End If
        End If

        If propertyName.Equals(_FileLayoutProperty.Name) Then
            ' FileLayout is writable only for a base account type holding the base currency; for
            ' example, a foreign-type account is always refused here.
            If AccountTypeDetails.IsBase = False OrElse CurrencyDetails.IsBaseCurrency = False Then
                Return False
            End If
        End If

        If propertyName.Equals(_BankShortCodeProperty.Name) OrElse propertyName.Equals(_BankNameProperty.Name) Then
            ' Bank name and short code are writable only when the company database country is AUS,
            ' PNG or NZL, and this result replaces the base class check.
            Return (UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code) OrElse
                   (UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.PNG.Code) OrElse
                   (UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.NZL.Code)
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' BankBranchNumber is checked by the shared CommonRules.CheckBSB rule.
        ValidationRules.AddRule(Of BankAccount)(AddressOf CommonRules.CheckBSB, _BankBranchNumberProperty, 10)
        ' CurrencyIsValid also reloads CurrencyDetails, so it is the rule that refreshes the
        ' lookup after a currency edit.
        ValidationRules.AddRule(Of BankAccount)(AddressOf CurrencyIsValid, _CurrencyProperty)
        ValidationRules.AddRule(Of BankAccount)(AddressOf BankNameValidation, _BankNameProperty)
        ValidationRules.AddRule(Of BankAccount)(AddressOf ShortCodeValidation, _BankShortCodeProperty)
        ValidationRules.AddRule(Of BankAccount)(AddressOf BankLayoutValidation, _FileLayoutProperty)
        ' Two separate rules share BankUserNumber: this one gives a warning when the value is
        ' empty, and the next one gives an error for non-digits.
        ValidationRules.AddRule(Of BankAccount)(AddressOf BankUserNumberValidation, _BankUserNumberProperty)
        ValidationRules.AddRule(Of BankAccount)(AddressOf BankUserNumberIsValid, _BankUserNumberProperty)
        ValidationRules.AddRule(Of BankAccount)(AddressOf CurrencyValuationMethodValid, _CurrencyValuationProperty)

        ' Re-runs CurrencyValuationMethodValid when Currency changes, since whether NotApplicable
        ' is allowed depends on whether the currency is base.
        ValidationRules.AddDependentProperty(_CurrencyProperty, _CurrencyValuationProperty)

        ValidationRules.AddRule(AddressOf CountryRules.ValidIBAN, _IBANProperty, -1)

        ValidationRules.AddRule(AddressOf CountryRules.ValidSWIFT, _SWIFTProperty, -1)


    End Sub

    ''' <summary>
    ''' Accepts everything outside the None rule state and leaves an invalid currency to
    ''' CurrencyIsValid. For example, a foreign currency with Buy passes, while a foreign currency
    ''' with NotApplicable fails with the second message.
    ''' </summary>
    Private Shared Function CurrencyValuationMethodValid(target As BankAccount, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.None Then
            Return True
        ElseIf target.CurrencyDetails.IsValid AndAlso target.CurrencyDetails.IsBaseCurrency AndAlso target.CurrencyValuation <> CurrencyValuationMethod.NotApplicable Then
            e.Description = "Base currency can only have a valuation method of not applicable"
            Return False
        ElseIf target.CurrencyDetails.IsValid AndAlso target.CurrencyDetails.IsBaseCurrency = False AndAlso target.CurrencyValuation = CurrencyValuationMethod.NotApplicable Then
            e.Description = "Foreign currency cannot have a valuation method of not applicable"
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Only runs its checks in the None rule state; otherwise it reports success without reloading
    ''' CurrencyDetails.
    ''' </summary>
    Private Shared Function CurrencyIsValid(target As BankAccount, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.None Then
            Return True
        End If
        ' Refreshes the cached currency lookup from the current Currency before any test, so the
        ' rules that read CurrencyDetails see this value afterwards.
        target.LoadProperty(_CurrencyDetailsProperty, Platform.Common.CurrencyDetailInfo.GetObject(target.Currency))
        ' Checks in order: valid currency, active currency, active account type, then the
        ' base/foreign pairing. A base currency on a non-base account type fails with the foreign
        ' bank message.
        If target.CurrencyDetails.IsValid Then
            If target.CurrencyDetails.Active = False Then
                e.Description = "Currency is not active"
                Return False

            ElseIf target.AccountTypeDetails.IsActive = False Then
                e.Description = "Account Type is not active"
                Return False
            ElseIf target.CurrencyDetails.IsBaseCurrency AndAlso target.AccountTypeDetails.IsBase = False Then
                e.Description = "Base currency cannot be used for a foreign bank"
                Return False
            ElseIf target.CurrencyDetails.IsBaseCurrency = False AndAlso target.AccountTypeDetails.IsBase Then
                e.Description = "Foreign currency cannot be used for a local bank"
                Return False
            Else
                Return True
            End If
        Else
            e.Description = "This is not a valid currency"
            Return False
        End If

    End Function

    ''' <summary>
    ''' An empty or null value passes here, because emptiness is reported only by
    ''' BankUserNumberValidation. For example, "123456" passes, while "12a456" fails.
    ''' </summary>
    Private Shared Function BankUserNumberIsValid(target As BankAccount, e As Csla.Validation.RuleArgs) As Boolean
        If Not String.IsNullOrEmpty(target.BankUserNumber) Then
            ' \A and \z anchor the whole string, so any non-digit character anywhere, including a
            ' trailing newline, fails the match.
            If Not System.Text.RegularExpressions.Regex.IsMatch(target.BankUserNumber, "\A[0-9]+\z") Then
                e.Description = "The field only accepts digits 0-9"
                Return False
            End If
        End If

        Return True
    End Function

    Private Shared Function ShortCodeValidation(target As BankAccount, e As Csla.Validation.RuleArgs) As Boolean
        ' Applies only to Australian databases where both lookups are valid and the account is a
        ' base type holding the base currency; elsewhere the rule always passes.
        If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code AndAlso
            target.AccountTypeDetails.IsValid AndAlso target.AccountTypeDetails.IsBase AndAlso
            target.CurrencyDetails.IsValid AndAlso target.CurrencyDetails.IsBaseCurrency Then
            If String.IsNullOrEmpty(target.BankShortCode) Then
                ' An empty short code is only a warning, but a non-empty one of the wrong length
                ' is left at the default severity. For example, "AB" fails, while "ABC" passes.
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Without this value any bank transfers may fail"
                Return False
            Else
                If target.BankShortCode.Length <> 3 Then
                    e.Description = "The field only accepts three characters"
                    Return False
                End If
            End If
        End If
        Return True
    End Function


    Private Shared Function BankNameValidation(target As BankAccount, e As Csla.Validation.RuleArgs) As Boolean
        ' Same Australian base-account condition as ShortCodeValidation, plus an empty name; it
        ' yields a warning rather than an error.
        If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code AndAlso
            target.AccountTypeDetails.IsValid AndAlso target.AccountTypeDetails.IsBase AndAlso
            target.CurrencyDetails.IsValid AndAlso target.CurrencyDetails.IsBaseCurrency _
            AndAlso String.IsNullOrEmpty(target.BankName) Then
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "Without this value any bank transfers may fail"
            Return False
        End If
        Return True
    End Function

    Private Shared Function BankUserNumberValidation(target As BankAccount, e As Csla.Validation.RuleArgs) As Boolean
        ' Warns only when the Australian base-account condition holds and BankUserNumber is empty;
        ' the digit check is a separate rule.
        If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code AndAlso
            target.AccountTypeDetails.IsValid AndAlso target.AccountTypeDetails.IsBase AndAlso
            target.CurrencyDetails.IsValid AndAlso target.CurrencyDetails.IsBaseCurrency _
            AndAlso String.IsNullOrEmpty(target.BankUserNumber) Then
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "Without this value any bank transfers may fail"
            Return False
        End If
        Return True
    End Function

    Private Shared Function BankLayoutValidation(target As BankAccount, e As Csla.Validation.RuleArgs) As Boolean
        ' A FileLayout of 0 counts as unset. New foreign accounts load 0, but this check never
        ' fires for them because it requires a base account type and base currency.
        If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code AndAlso
           target.AccountTypeDetails.IsValid AndAlso target.AccountTypeDetails.IsBase AndAlso
            target.CurrencyDetails.IsValid AndAlso target.CurrencyDetails.IsBaseCurrency _
            AndAlso target.FileLayout = 0 Then
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "Without this value you will not be able to do bank transfers from this bank"
            Return False
        End If
        Return True
    End Function

#End Region

#End Region

#Region " Constructor "

    '''<summary>
    ''' Create a new BankAccount
    ''' </summary>
    Private Sub New()
        ' Require use of factory methods
        DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Get a BankAccount
    ''' </summary>
    Friend Shared Function GetObject(accountId As Integer, accountType As Integer) As BankAccount
        ' Any Id of zero or below, for example 0 or -1, creates a fresh child with defaults for
        ' accountType instead of querying the database.
        If accountId <= 0 Then
            Return DataPortal.CreateChild(Of BankAccount)(accountType)
        Else
            Return DataPortal.FetchChild(Of BankAccount)(accountId, accountType)
        End If
    End Function

#End Region

#Region " Data Access "
    ''' <summary>
    ''' When creating a new BankAccount the account type defines several default values
    ''' </summary>
    Private Overloads Sub Child_Create(accountType As Integer)
        ' Defaults are loaded before the base Child_Create runs.
        OnCreate(accountType)
        MyBase.Child_Create()
    End Sub

    Private Overloads Sub OnCreate(accountType As Integer)
        LoadProperty(_AccountTypeDetailsProperty, AccountTypeDetailInfo.GetObject(accountType))
        ' A valid base account type defaults to currency 1 with NotApplicable valuation. Any other
        ' type, including an invalid lookup, gets currency 0, FileLayout 0 and Buy.
        If AccountTypeDetails.IsValid AndAlso AccountTypeDetails.IsBase Then
            LoadProperty(_CurrencyProperty, 1)
            LoadProperty(_CurrencyValuationProperty, CurrencyValuationMethod.NotApplicable)

        Else
            LoadProperty(_CurrencyProperty, Nothing)
            LoadProperty(_FileLayoutProperty, Nothing)
            LoadProperty(_CurrencyValuationProperty, CurrencyValuationMethod.Buy)
        End If
        ' Loads the currency lookup for whichever Currency was just set, so the rules and
        ' CanWriteProperty have details to read.
        LoadProperty(_CurrencyDetailsProperty, Platform.Common.CurrencyDetailInfo.GetObject(Currency))

        ' Marks the object new, so the next save goes through Child_Insert. Child_Fetch relies on
        ' this when it falls back to defaults.
        MarkNew()
    End Sub

    Private Overloads Sub Child_Fetch(accountId As Integer, accountType As Integer)
        Using ctm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctm.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' Column names come from registered property names, so this produces columns such
                ' as BankBranchNumber, CurrencyId, CurrencyValuationMethodId and BankLayoutId from
                ' [gl].[BankAccount] for the given AccountId.
                cmd.CommandText = String.Format("SELECT {0},{1},{2},{3},{4},{5},{6},{7},{8}, {9}, {10}, {11} FROM {12} WHERE {13} = @AccountId",
                                                _BankBranchNumberProperty.Name,
                                                _AccountNameProperty.Name,
                                                _AccountNumberProperty.Name,
                                                _CurrencyProperty.Name & "Id",
                                                _CurrencyValuationProperty.Name & "MethodId",
                                                _BankShortCodeProperty.Name,
                                                _BankNameProperty.Name,
                                                _BranchNameProperty.Name,
                                                "BankLayoutId",
                                                _BankUserNumberProperty.Name,
                                                _IBANProperty.Name,
                                                _SWIFTProperty.Name,
                                                "[gl].[BankAccount]",
                                                "AccountId")
                cmd.Parameters.AddWithValue("@AccountId", accountId)
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        If dr.Read Then
                            LoadProperty(_BankBranchNumberProperty, .GetString(_BankBranchNumberProperty.Name))
                            LoadProperty(_AccountNameProperty, .GetString(_AccountNameProperty.Name))
                            LoadProperty(_AccountNumberProperty, .GetString(_AccountNumberProperty.Name))
                            ' The reader column names must match the ones built into the SELECT
                            ' above, including the Id and MethodId suffixes.
                            LoadProperty(_CurrencyProperty, .GetInteger(_CurrencyProperty.Name & "Id"))
                            LoadProperty(_CurrencyValuationProperty, CType(.GetInteger(_CurrencyValuationProperty.Name & "MethodId"), CurrencyValuationMethod))
                            LoadProperty(_BankNameProperty, .GetString(_BankNameProperty.Name))
                            LoadProperty(_BranchNameProperty, .GetString(_BranchNameProperty.Name))
                            LoadProperty(_BankShortCodeProperty, .GetString(_BankShortCodeProperty.Name))
                            LoadProperty(_FileLayoutProperty, .GetInteger("BankLayoutId"))
                            LoadProperty(_BankUserNumberProperty, .GetString(_BankUserNumberProperty.Name))
                            LoadProperty(_IBANProperty, .GetString(_IBANProperty.Name))
                            LoadProperty(_SWIFTProperty, .GetString(_SWIFTProperty.Name))
                            ' Both lookups are loaded after the stored values, because the pairing
                            ' test below needs them.
                            LoadProperty(_CurrencyDetailsProperty, Platform.Common.CurrencyDetailInfo.GetObject(Currency))
                            LoadProperty(_AccountTypeDetailsProperty, AccountTypeDetailInfo.GetObject(accountType))
                            ' A stored row whose currency contradicts the account type, such as a
                            ' base type with a foreign currency, is replaced with OnCreate
                            ' defaults and marked new, discarding the stored currency and
                            ' valuation.
                            If AccountTypeDetails.IsBase AndAlso CurrencyDetails.IsBaseCurrency = False Then
                                OnCreate(accountType)
                            ElseIf AccountTypeDetails.IsBase = False AndAlso CurrencyDetails.IsBaseCurrency Then
                                OnCreate(accountType)
                            End If
                        Else
                            ' With no stored row for this account, the object falls back to
                            ' defaults and is marked new, so it is inserted on save.
                            OnCreate(accountType)
                        End If
                        ' Runs the rules after loading so that warnings and errors exist before
                        ' any edit is made.
                        CheckRules(ValidationRuleState.PropertyHasChanged)
                    End With
                End Using

            End Using
        End Using
    End Sub

    Private Overloads Sub Child_Insert(parentAccount As Account)
        ' Insert and update share DoInsertUpdate, because both call the same merge procedure keyed
        ' by the parent account's Id.
        DoInsertUpdate(parentAccount)
    End Sub

    Private Overloads Sub Child_Update(parentAccount As Account)
        DoInsertUpdate(parentAccount)
    End Sub

    Private Overloads Sub Child_DeleteSelf(parentAccount As Account)
        Using ctm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[gl].[deleteBankAccount]"
                ' The row is identified only by the parent account's Id, because this object has
                ' no key of its own.
                cmd.Parameters.AddWithValue("@AccountId", parentAccount.Id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(parentAccount As Account)
        Using ctm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd = ctm.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[gl].[mergeBankAccount]"
                ' Reads the properties with CSLA's property checks turned off, so read permissions
                ' don't block saving.
                Using BypassPropertyChecks
                    With cmd
                        .Parameters.AddWithValue("@AccountId", parentAccount.Id)
                        .Parameters.AddWithValue("@BankBranchNumber", BankBranchNumber)
                        .Parameters.AddWithValue("@AccountNumber", AccountNumber)
                        .Parameters.AddWithValue("@AccountName", AccountName)
                        .Parameters.AddWithValue("@CurrencyId", Currency)
                        ' A base currency always saves valuation 0, which is NotApplicable; a
                        ' foreign currency saves the enum's integer, for example Sell gives 2.
                        .Parameters.AddWithValue("@ValuationMethod", If(CurrencyDetails.IsBaseCurrency, 0, CInt(CurrencyValuation)))
                        .Parameters.AddWithValue("@BankName", BankName)
                        .Parameters.AddWithValue("@BranchName", BranchName)
                        .Parameters.AddWithValue("@BankShortCode", BankShortCode)
                        .Parameters.AddWithValue("@BankLayoutId", FileLayout)
                        .Parameters.AddWithValue("@BankUserNumber", BankUserNumber)
                        .Parameters.AddWithValue("@IBAN", IBAN)
                        .Parameters.AddWithValue("@SWIFT", SWIFT)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Using
    End Sub
#End Region

End Class

End Namespace
