' Holds one payee row of a taxable payments report as a CSLA child object that is loaded from a
' data reader and checked by validation rules. GetObject passes the reader to the CSLA data
' portal, which calls Child_Fetch. Child_Fetch copies the columns into registered properties,
' derives the state enum and post code, strips phone and BSB formatting, sets Include to True and
' then runs CheckRules. Most rules return True at once when the line is not included or when the
' base class RuleState is not PropertyHasChanged, so they only report errors on included lines.
' Country, state and post code are registered as dependent on one another, and changing Include
' re-runs the rules of the other checked fields.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports System.Text.RegularExpressions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace BusinessActivity.Transaction

    ''' <summary>
    ''' Serializable so the CSLA data portal can carry the object; the private constructor leaves
    ''' GetObject as the only way in.
    ''' </summary>
    <Serializable()> _
    Public Class TaxablePaymentsLine : Inherits CalvefenBusinessBase(Of TaxablePaymentsLine)

#Region "Variables"

        ''' <summary>
        ''' Matches every character that is not a digit or a space. Child_Fetch replaces each match
        ''' with nothing, so "(02) 9999 8888" becomes "02 9999 8888", which has the 12 characters
        ''' that ValidatePhoneNumber expects.
        ''' </summary>
        Private Shared numericPattern As New System.Text.RegularExpressions.Regex("[^0-9 ]")

#End Region

#Region "Properties"

#Region "Queried"

        'Id
        Protected Shared ReadOnly _Id As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Read-only and filled only by Child_Fetch, which reads it from the SupplierId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return MyBase.GetProperty(_Id)
            End Get
        End Property

        'PayeeABNProperty
        Protected Shared ReadOnly _PayeeABNProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeABN)
        ''' <summary>
        ''' Editable; its rule ValidateTaxNumber checks Include but not RuleState, unlike most rules
        ''' here.
        ''' </summary>
        Public Property PayeeABN() As String
            Get
                Return MyBase.GetProperty(_PayeeABNProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_PayeeABNProperty, value)
            End Set
        End Property

        'PayeeCodeProperty
        Protected Shared ReadOnly _PayeeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeCode)
        Public ReadOnly Property PayeeCode() As String
            Get
                Return MyBase.GetProperty(_PayeeCodeProperty)
            End Get
        End Property

        'PayeeNameProperty
        Protected Shared ReadOnly _PayeeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeName)
        Public ReadOnly Property PayeeName() As String
            Get
                Return MyBase.GetProperty(_PayeeNameProperty)
            End Get
        End Property

        'PayeeSurnameProperty
        Protected Shared ReadOnly _PayeeSurnameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeSurname)
        Public ReadOnly Property PayeeSurname() As String
            Get
                Return MyBase.GetProperty(_PayeeSurnameProperty)
            End Get
        End Property

        'PayeeFirstNameProperty
        Protected Shared ReadOnly _PayeeFirstNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeFirstName)
        Public ReadOnly Property PayeeFirstName() As String
            Get
                Return MyBase.GetProperty(_PayeeFirstNameProperty)
            End Get
        End Property

        'PayeeSecondNameProperty
        Protected Shared ReadOnly _PayeeSecondNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeSecondName)
        Public ReadOnly Property PayeeSecondName() As String
            Get
                Return MyBase.GetProperty(_PayeeSecondNameProperty)
            End Get
        End Property

        'PayeeNonIndividualBusinessNameProperty
        Protected Shared ReadOnly _PayeeNonIndividualBusinessNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeNonIndividualBusinessName)
        Public ReadOnly Property PayeeNonIndividualBusinessName() As String
            Get
                Return MyBase.GetProperty(_PayeeNameProperty)
            End Get
        End Property

        'PayeeTradingNameProperty
        Protected Shared ReadOnly _PayeeTradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeTradingName)
        Public ReadOnly Property PayeeTradingName() As String
            Get
                Return MyBase.GetProperty(_PayeeTradingNameProperty)
            End Get
        End Property

        'PayeeAddressLine1Property
        Protected Shared ReadOnly _PayeeAddressLine1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeAddressLine1)
        Public Property PayeeAddressLine1() As String
            Get
                Return MyBase.GetProperty(_PayeeAddressLine1Property)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_PayeeAddressLine1Property, value)
            End Set
        End Property

        'PayeeAddressLine2Property
        Protected Shared ReadOnly _PayeeAddressLine2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeAddressLine2)
        Public Property PayeeAddressLine2() As String
            Get
                Return MyBase.GetProperty(_PayeeAddressLine2Property)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_PayeeAddressLine2Property, value)
            End Set
        End Property

        'PayeeSuburbProperty
        Protected Shared ReadOnly _PayeeSuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeSuburb)
        Public Property PayeeSuburb() As String
            Get
                Return MyBase.GetProperty(_PayeeSuburbProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_PayeeSuburbProperty, value)
            End Set
        End Property

        'PayeeStateIdProperty
        Private Shared ReadOnly _PayeeStateIdProperty As PropertyInfo(Of TaxablePaymentStateLocations) = RegisterProperty(Of TaxablePaymentStateLocations)(Function(c) c.PayeeStateId)
        ''' <summary>
        ''' The state as an enum is the value that gets edited; ValidateState copies its enum name
        ''' into PayeeState and forces post code 9999 when it is OTH.
        ''' </summary>
        Public Property PayeeStateId() As TaxablePaymentStateLocations
            Get
                Return MyBase.GetProperty(_PayeeStateIdProperty)
            End Get
            Set(ByVal value As TaxablePaymentStateLocations)
                MyBase.SetProperty(_PayeeStateIdProperty, value)
            End Set
        End Property

        'PayeeStateProperty
        Protected Shared ReadOnly _PayeeStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeState)
        ''' <summary>
        ''' Child_Fetch loads this text from the source, and ValidateState later overwrites it
        ''' through LoadProperty, which writes the value without going through SetProperty.
        ''' </summary>
        Public Property PayeeState() As String
            Get
                Return MyBase.GetProperty(_PayeeStateProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_PayeeStateProperty, value)
            End Set
        End Property

        'PayeePostCodeProperty
        Protected Shared ReadOnly _PayeePostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeePostCode)
        Public Property PayeePostCode() As String
            Get
                Return MyBase.GetProperty(_PayeePostCodeProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_PayeePostCodeProperty, value)
            End Set
        End Property

        'PayeeCountryProperty
        Protected Shared ReadOnly _PayeeCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeCountry)
        Public Property PayeeCountry() As String
            Get
                Return MyBase.GetProperty(_PayeeCountryProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_PayeeCountryProperty, value)
            End Set
        End Property

        '_PayeeContactPhoneNumberProperty
        Protected Shared ReadOnly _PayeeContactPhoneNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeContactPhoneNumber)
        Public Property PayeeContactPhoneNumber() As String
            Get
                Return MyBase.GetProperty(_PayeeContactPhoneNumberProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_PayeeContactPhoneNumberProperty, value)
            End Set
        End Property

        'PayeeBSBProperty
        Protected Shared ReadOnly _PayeeBSBProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeBSB)
        ''' <summary>
        ''' Stored with its dashes removed by Child_Fetch; CheckBankBranch empties both this and the
        ''' account number when it is not 1 to 6 digits.
        ''' </summary>
        Public ReadOnly Property PayeeBSB() As String
            Get
                Return MyBase.GetProperty(_PayeeBSBProperty)
            End Get
        End Property

        'PayeeBankAccountNumberProperty
        Protected Shared ReadOnly _PayeeBankAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeBankAccountNumber)
        ''' <summary>
        ''' The length of 9 agrees with CheckBankAccount, which accepts 1 to 9 digits.
        ''' </summary>
        <StringLength(9)> _
        Public ReadOnly Property PayeeBankAccountNumber() As String
            Get
                Return MyBase.GetProperty(_PayeeBankAccountNumberProperty)
            End Get
        End Property

        'GrossAmountPaidProperty
        Protected Shared ReadOnly _GrossAmountPaidProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GrossAmountPaidAmount)
        ''' <summary>
        ''' Amounts are whole Integers; ValidateAmount only rejects values below zero, so 0 passes.
        ''' </summary>
        Public ReadOnly Property GrossAmountPaidAmount() As Integer
            Get
                Return MyBase.GetProperty(_GrossAmountPaidProperty)
            End Get
        End Property

        'TotalTaxWithheldProperty
        Protected Shared ReadOnly _TotalTaxWithheldProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TotalTaxWithheld)
        Public ReadOnly Property TotalTaxWithheld() As Integer
            Get
                Return MyBase.GetProperty(_TotalTaxWithheldProperty)
            End Get
        End Property

        'TotalGSTProperty
        Protected Shared ReadOnly _TotalGSTProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TotalGST)
        Public ReadOnly Property TotalGST() As Integer
            Get
                Return MyBase.GetProperty(_TotalGSTProperty)
            End Get
        End Property

        'IsAmendmentIndicator
        Protected Shared ReadOnly _AmendmentIndicatorProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AmendmentIndicator)
        Public Property AmendmentIndicator() As Boolean
            Get
                Return MyBase.GetProperty(_AmendmentIndicatorProperty)
            End Get
            Set(ByVal value As Boolean)
                MyBase.SetProperty(_AmendmentIndicatorProperty, value)
            End Set
        End Property
#End Region

#Region "UI only"
        'IsSelected
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
        ''' <summary>
        ''' Include is a selection flag with no column behind it; Child_Fetch sets it to True, and
        ''' its rule IncludeChanged refreshes the other rules whenever it changes.
        ''' </summary>
        Public Property Include() As Boolean
            Get
                Return MyBase.GetProperty(_IncludeProperty)
            End Get
            Set(ByVal value As Boolean)
                MyBase.SetProperty(_IncludeProperty, value)
            End Set
        End Property
#End Region

#End Region

#Region "Validation"

        ''' <summary>
        ''' Each rule is a shared function of the line and RuleArgs; a False result records a broken
        ''' rule with the Description and Severity it set on e, and a True result clears it.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            ' call base rules first
            MyBase.AddBusinessRules()

            'Phone Contact Rule
            ValidationRules.AddRule(AddressOf ValidatePhoneNumber, _PayeeContactPhoneNumberProperty)
            ' Runs on every check of the ABN, since ValidateTaxNumber has no RuleState guard.
            ValidationRules.AddRule(AddressOf ValidateTaxNumber, _PayeeABNProperty)

            'Pay Name Rule
            ValidationRules.AddRule(AddressOf ValidatePayeeName, _PayeeNameProperty)

            'Address rules
            ValidationRules.AddRule(AddressOf ValidateAddressLine1, _PayeeAddressLine1Property)
            ' Suburb, post code, state and country rules all return True while Include is False,
            ' so an excluded line never reports address errors.
            ValidationRules.AddRule(AddressOf ValidateSuburb, _PayeeSuburbProperty)
            ValidationRules.AddRule(AddressOf ValidatePostCode, _PayeePostCodeProperty)
            ValidationRules.AddRule(AddressOf ValidateState, _PayeeStateIdProperty)
            ValidationRules.AddRule(AddressOf ValidateCountry, _PayeeCountryProperty)

            ' AddDependentProperty(primary, dependent) makes CSLA re-run the dependent property's
            ' rules when the primary changes. The six calls cover every ordered pair of country,
            ' state and post code, so setting the state to OTH also rechecks country and post
            ' code.
            ValidationRules.AddDependentProperty(_PayeeStateIdProperty, _PayeeCountryProperty)
            ValidationRules.AddDependentProperty(_PayeePostCodeProperty, _PayeeCountryProperty)
            ValidationRules.AddDependentProperty(_PayeeCountryProperty, _PayeeStateIdProperty)
            ValidationRules.AddDependentProperty(_PayeePostCodeProperty, _PayeeStateIdProperty)
            ValidationRules.AddDependentProperty(_PayeeCountryProperty, _PayeePostCodeProperty)
            ValidationRules.AddDependentProperty(_PayeeStateIdProperty, _PayeePostCodeProperty)

            'Bank detail rules
            ValidationRules.AddRule(AddressOf CheckBankBranch, _PayeeBSBProperty)
            ' The two bank rules check neither Include nor RuleState, so they also run during the
            ' CheckRules call at the end of Child_Fetch and can empty the bank fields at load
            ' time.
            ValidationRules.AddRule(AddressOf CheckBankAccount, _PayeeBankAccountNumberProperty)

            'Amount rules
            ValidationRules.AddRule(AddressOf ValidateAmount, _GrossAmountPaidProperty)
            ' One function serves all three amount properties and tells them apart by
            ' e.PropertyName.
            ValidationRules.AddRule(AddressOf ValidateAmount, _TotalTaxWithheldProperty)
            ValidationRules.AddRule(AddressOf ValidateAmount, _TotalGSTProperty)

            'IsSelected
            ValidationRules.AddRule(AddressOf IncludeChanged, _IncludeProperty)

        End Sub

        ''' <summary>
        ''' Re-runs the rules of the checked fields when Include changes. Unticking a line makes
        ''' each of those rules return True and clear its error, while ticking it again re-evaluates
        ''' them.
        ''' </summary>
        Private Shared Function IncludeChanged(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            ' Outside the PropertyHasChanged state nothing is rechecked, which stops the cascade
            ' while RuleState is in any other state.
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            ' The two bank properties are left out of this list, because their rules do not depend
            ' on Include.
            target.CheckRules(_PayeeContactPhoneNumberProperty)
            target.CheckRules(_PayeeABNProperty)
            target.CheckRules(_PayeePostCodeProperty)
            target.CheckRules(_PayeeCountryProperty)
            target.CheckRules(_PayeeStateIdProperty)
            target.CheckRules(_PayeeAddressLine1Property)
            target.CheckRules(_PayeeSuburbProperty)
            target.CheckRules(_PayeeNameProperty)
            target.CheckRules(_GrossAmountPaidProperty)
            target.CheckRules(_TotalGSTProperty)
            target.CheckRules(_TotalTaxWithheldProperty)
            Return True
        End Function

        ''' <summary>
        ''' Accepts 1 to 6 digits only, with no separators; "062000" passes while "062-000" would
        ''' fail, which is why Child_Fetch removes dashes first.
        ''' </summary>
        Private Shared Function CheckBankBranch(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            Dim validBankBranch = Regex.Match(target.PayeeBSB, "^[0-9]{1,6}$")
            If Not validBankBranch.Success Then
                ' A failure is a warning, not an error, because the bad value is replaced rather
                ' than kept.
                e.Description = [String].Format("{0} is invalid, replaced with default value.", e.PropertyName.ToFriendlyName())
                e.Severity = RuleSeverity.Warning
                ' Both bank fields are emptied together, so a line never keeps an account number
                ' without its branch, or the reverse.
                target.LoadProperty(_PayeeBSBProperty, String.Empty)
                target.LoadProperty(_PayeeBankAccountNumberProperty, String.Empty)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Mirrors CheckBankBranch for the account number: an account such as "12 345 678", which
        ''' contains spaces, fails the 1 to 9 digit pattern, and both bank fields are then emptied
        ''' with a warning.
        ''' </summary>
        Public Shared Function CheckBankAccount(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            Dim validBankAccount = Regex.Match(target.PayeeBankAccountNumber, "^[0-9]{1,9}$")
            If Not validBankAccount.Success Then
                e.Description = [String].Format("{0} is invalid, replaced with default value.", e.PropertyName.ToFriendlyName())
                e.Severity = RuleSeverity.Warning
                target.LoadProperty(_PayeeBSBProperty, String.Empty)
                target.LoadProperty(_PayeeBankAccountNumberProperty, String.Empty)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Requires a non-empty first address line on included lines; the second line has no rule.
        ''' </summary>
        Private Shared Function ValidateAddressLine1(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            If target.Include = False Then Return True
            ' This guard is shared by most rules here, so they report only while the base class
            ' RuleState is PropertyHasChanged.
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If String.IsNullOrEmpty(target.PayeeAddressLine1) Then
                e.Severity = RuleSeverity.Error
                e.Description = "Address Line 1 is required."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Registered against the PayeeName property, which has no public setter, so the value it
        ''' checks comes from Child_Fetch.
        ''' </summary>
        Private Shared Function ValidatePayeeName(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            If target.Include = False Then Return True
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If String.IsNullOrEmpty(target.PayeeName) Then
                e.Severity = RuleSeverity.Error
                e.Description = "Payee name is required."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Dispatches on the property name so one registration per amount can share the code; a
        ''' name outside the three branches falls through to True.
        ''' </summary>
        Private Shared Function ValidateAmount(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            If target.Include = False Then Return True
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If e.PropertyName.Equals(_TotalGSTProperty.Name) Then
                If target.TotalGST < 0 Then
                    e.Severity = RuleSeverity.Error
                    e.Description = "Total GST cannot be negative."
                    Return False
                End If
            ElseIf e.PropertyName.Equals(_TotalTaxWithheldProperty.Name) Then
                If target.TotalTaxWithheld < 0 Then
                    e.Severity = RuleSeverity.Error
                    e.Description = "Total tax withheld cannot be negative."
                    Return False
                End If
            ElseIf e.PropertyName.Equals(_GrossAmountPaidProperty.Name) Then
                If target.GrossAmountPaidAmount < 0 Then
                    e.Severity = RuleSeverity.Error
                    e.Description = "Gross amount paid cannot be negative."
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Same required-value pattern as ValidateAddressLine1; an empty or Nothing suburb is an
        ''' error on included lines.
        ''' </summary>
        Private Shared Function ValidateSuburb(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            If target.Include = False Then Return True
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If String.IsNullOrEmpty(target.PayeeSuburb) Then
                e.Severity = RuleSeverity.Error
                e.Description = "Suburb is required."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' An empty number is accepted. Any other value must be exactly 12 characters long and
        ''' match one of the two spaced layouts.
        ''' </summary>
        Private Shared Function ValidatePhoneNumber(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean

            If target.Include = False Then Return True
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            'length check test had to be added to allow blank input validation to pass. 
            'Reason : Regex matches when no input are also passing the test and hence 
            'throwing invalid content to save on line deletion without any phone number
            If target IsNot Nothing AndAlso target.PayeeContactPhoneNumber.Length > 0 AndAlso (target.PayeeContactPhoneNumber.Length <> 12 OrElse (Not Regex.IsMatch(target.PayeeContactPhoneNumber, "\(?(\d{2})\)? ?(\d{4}) (\d{4})") AndAlso Not Regex.IsMatch(target.PayeeContactPhoneNumber, "\(?(\d{4})\)? ?(\d{3}) (\d{3})"))) Then
                e.Severity = RuleSeverity.Error
                e.Description = "The phone number must be in the format 'XX XXXX XXXX' or 'XXXX XXX XXX'."
            Else
                Return True
            End If
            Return False

        End Function

        ''' <summary>
        ''' Public so other code can call it. It skips empty ABNs and hands a non-empty one to
        ''' CountryRules.ValidTaxFileNumber, whose result becomes the rule result.
        ''' </summary>
        Public Shared Function ValidateTaxNumber(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean

            If target.Include = False Then Return True
            If String.IsNullOrEmpty(target.PayeeABN) = False Then
                Return CountryRules.ValidTaxFileNumber(target, e)
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Accepts a numeric value whose trimmed length is 4, so "2000" passes and "200" or "20a0"
        ''' fail; state OTH further requires exactly "9999".
        ''' </summary>
        Private Shared Function ValidatePostCode(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            If target.Include = False Then Return True
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If Not IsNumeric(target.PayeePostCode) OrElse target.PayeePostCode.Trim.Length <> 4 Then
                e.Description = "PostCode can only be a 4 digit number."
                Return False
            End If

            ' The comparison uses the untrimmed value, so for OTH only the exact text "9999" is
            ' accepted.
            If target.PayeeStateId = TaxablePaymentStateLocations.OTH AndAlso target.PayeePostCode <> "9999" Then
                e.Description = "PostCode can only be '9999' for Payee State 'OTH'."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Keeps the PayeeState text in step with the enum and turns any failure while doing so
        ''' into a rule error.
        ''' </summary>
        Private Shared Function ValidateState(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            If target.Include = False Then Return True
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

            Try
                ' LoadProperty writes the state name directly; the state text has no rule of its
                ' own to trigger.
                target.LoadProperty(_PayeeStateProperty, [Enum].GetName(GetType(TaxablePaymentStateLocations), target.PayeeStateId))

                ' SetProperty is used here rather than LoadProperty, so the forced post code goes
                ' through the normal property change and its rules, including the country rule
                ' that depends on it.
                If target.PayeeStateId = TaxablePaymentStateLocations.OTH Then target.SetProperty(_PayeePostCodeProperty, "9999")
            Catch ex As System.Exception
                e.Description = "State value is invalid."
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' A country is only checked for overseas lines, meaning post code 9999 or state OTH. There
        ''' it must be present and must not match "Australia" or "AUS" under the project's Contains
        ''' extension.
        ''' </summary>
        Private Shared Function ValidateCountry(ByVal target As TaxablePaymentsLine, ByVal e As RuleArgs) As Boolean
            If target.Include = False Then Return True
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

            ' Either condition is enough, so a line with state OTH is checked even before its post
            ' code has become 9999.
            If target.PayeePostCode = "9999" OrElse target.PayeeStateId = TaxablePaymentStateLocations.OTH Then
                If String.IsNullOrWhiteSpace(target.PayeeCountry) Then
                    e.Description = "Country is required for Post Code '9999'."
                    e.Severity = RuleSeverity.Error
                    Return False
                End If
                If target.PayeeCountry.Contains(True, "Australia", "AUS") Then
                    e.Description = "Country is not valid for Post Code '9999'"
                    e.Severity = RuleSeverity.Error
                    Return False
                End If
            End If
            Return True
        End Function

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Private so that instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        'Local factory methods
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As TaxablePaymentsLine

            ' FetchChild creates the object and calls Child_Fetch with the same reader, which must
            ' already be positioned on the row to load.
            Return DataPortal.FetchChild(Of TaxablePaymentsLine)(edr)
        End Function

#End Region

        ''' <summary>
        ''' Column names here must match the result set read by the caller. Every value goes in
        ''' through LoadProperty, and CheckRules runs once at the end.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' The row's SupplierId becomes this line's Id.
                LoadProperty(_Id, .GetInteger("SupplierId"))
                LoadProperty(_PayeeABNProperty, .GetString("PayeeABN"))
                LoadProperty(_PayeeCodeProperty, .GetString("PayeeCode"))
                LoadProperty(_PayeeNameProperty, .GetString("PayeeName"))
                LoadProperty(_PayeeSurnameProperty, .GetString("PayeeSurname"))
                LoadProperty(_PayeeFirstNameProperty, .GetString("PayeeFirstName"))
                LoadProperty(_PayeeSecondNameProperty, .GetString("PayeeSecondName"))
                LoadProperty(_PayeeTradingNameProperty, .GetString("PayeeTradingName"))
                ' The source holds a single address column, which TaxablePayments.SplitAddress
                ' receives along with both address line properties.
                TaxablePayments.SplitAddress(.GetString("PayeeAddressLine1"), PayeeAddressLine1, PayeeAddressLine2)
                LoadProperty(_PayeeSuburbProperty, .GetString("PayeeSuburb"))
                LoadProperty(_PayeeStateProperty, .GetString("PayeeState"))
                LoadProperty(_PayeeCountryProperty, .GetString("PayeeCountry"))

                Try
                    ' Spaces are removed before parsing so the text can match an enum member name;
                    ' any parse failure, including an empty state, falls back to OTH.
                    LoadProperty(_PayeeStateIdProperty, [Enum].Parse(GetType(TaxablePaymentStateLocations), edr.GetString("PayeeState").Replace(" ", "")))
                Catch ex As System.Exception
                    LoadProperty(_PayeeStateIdProperty, TaxablePaymentStateLocations.OTH)
                End Try

                ' The stored post code is kept only for a named state with an Australian country;
                ' every other row gets 9999. For example, state "NSW" with country "New Zealand"
                ' gets 9999, and so does a row whose state failed to parse.
                If PayeeStateId <> TaxablePaymentStateLocations.OTH AndAlso PayeeCountry.Contains(True, "Australia", "AUS") Then
                    LoadProperty(_PayeePostCodeProperty, .GetString("PayeePostCode"))
                Else
                    LoadProperty(_PayeePostCodeProperty, "9999")
                End If

                ' Keeps only digits and spaces from the stored phone number, so bracketed or
                ' punctuated forms can still pass ValidatePhoneNumber.
                LoadProperty(_PayeeContactPhoneNumberProperty, numericPattern.Replace(.GetString("PayeeContactPhoneNumber"), ""))
                ' Dashes are removed so a stored "062-000" reaches CheckBankBranch as "062000".
                LoadProperty(_PayeeBSBProperty, .GetString("PayeeBSB").Replace("-", String.Empty))
                LoadProperty(_PayeeBankAccountNumberProperty, .GetString("PayeeBankAccountNumber"))
                LoadProperty(_GrossAmountPaidProperty, .GetInteger("GrossAmountPaid"))
                LoadProperty(_TotalTaxWithheldProperty, .GetInteger("TotalTaxWithheld"))
                LoadProperty(_TotalGSTProperty, .GetInteger("TotalGST"))
                ' Fetched lines start as not amended and included; Include is set before
                ' CheckRules so the Include guards in the rules see True.
                LoadProperty(_AmendmentIndicatorProperty, False)
                LoadProperty(_IncludeProperty, True)

                ' Runs every registered rule once. Rules guarded by RuleState pass unless the base
                ' class reports PropertyHasChanged at this point, while the bank and ABN rules are
                ' evaluated in full.
                CheckRules()
            End With
        End Sub

    End Class

End Namespace
