' Defines the editable business object behind the taxable payments export. It holds the payer
' identity and addresses, a period choice with start and end dates, tax codes, a test-run flag,
' the output folder and name, and the child list of payment lines. Validation rules both check
' input and drive behaviour: changing the period choice or tax codes reloads the line list through
' FilterChanged, and an edit to a child line re-runs the tax-code rules instead. Objects are only
' created, prefilled from the company record, and inserted. Saving a new object runs GetData,
' ProduceExportFile and ArchiveExportFile inside one transaction scope, while fetch, update and
' delete throw.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports System.IO
Imports System.Transactions
Imports System.Text
Imports Calvefen.Vision.Platform.Commands

Namespace BusinessActivity.Transaction
    <Serializable>
    Partial Public Class TaxablePayments
        Inherits CalvefenBusinessBase(Of TaxablePayments)
        Implements ITaxablePayment
        Implements IDateRange

#Region "properties"

        ''' <summary>
        ''' Kept per instance, so each object has its own flag. OnChildChanged sets it and the
        ''' next FilterChanged run clears it, which keeps a line edit from reloading the whole line
        ''' list.
        ''' </summary>
        Private _blnCheckingChildren As Boolean

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Required and at most 200 characters, which is the width of the company name field in the
        ''' supplier and payer records.
        ''' </summary>
        Private Shared ReadOnly _CompanyNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CompanyName)

        <Required>
        <StringLength(200)>
        Public Property CompanyName As String
            Get
                Return GetProperty(_CompanyNameProperty)
            End Get
            Set(value As String)
                SetProperty(_CompanyNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts empty on create, so it fails Required until a contact is entered. Its limit of 38
        ''' matches its export field.
        ''' </summary>
        Private Shared ReadOnly _ContactNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContactName)

        <Required>
        <StringLength(38)>
        Public Property ContactName As String
            Get
                Return GetProperty(_ContactNameProperty)
            End Get
            Set(value As String)
                SetProperty(_ContactNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Filled on create by SplitAddress, which already limits it to 38 characters.
        ''' </summary>
        Private Shared ReadOnly _PhysicalAddressLine1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalAddressLine1)

        <Required>
        <StringLength(38)>
        Public Property PhysicalAddressLine1 As String
            Get
                Return GetProperty(_PhysicalAddressLine1Property)
            End Get
            Set(value As String)
                SetProperty(_PhysicalAddressLine1Property, value)
            End Set
        End Property

        Private Shared ReadOnly _PhysicalAddressLine2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalAddressLine2)

        <StringLength(38)>
        Public Property PhysicalAddressLine2 As String
            Get
                Return GetProperty(_PhysicalAddressLine2Property)
            End Get
            Set(value As String)
                SetProperty(_PhysicalAddressLine2Property, value)
            End Set
        End Property

        Private Shared ReadOnly _PhysicalSuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalSuburb)

        <Required>
        <StringLength(27)>
        Public Property PhysicalSuburb As String
            Get
                Return GetProperty(_PhysicalSuburbProperty)
            End Get
            Set(value As String)
                SetProperty(_PhysicalSuburbProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Exported by its member name into a 3-character field. The OTH member is tied to post
        ''' code 9999 by ValidatePostCode, ValidateState and CountryRequired.
        ''' </summary>
        Private Shared ReadOnly _PhysicalStateProperty As PropertyInfo(Of TaxablePaymentStateLocations) = RegisterProperty(Of TaxablePaymentStateLocations)(Function(c) c.PhysicalState)

        <Required>
        Public Property PhysicalState As TaxablePaymentStateLocations
            Get
                Return GetProperty(_PhysicalStateProperty)
            End Get
            Set(value As TaxablePaymentStateLocations)
                SetProperty(_PhysicalStateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Must be four digits to pass ValidatePostCode, and ValidateState forces it to 9999 when
        ''' the state is OTH.
        ''' </summary>
        Private Shared ReadOnly _PhysicalPostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalPostCode)

        <Required>
        <StringLength(4)>
        Public Property PhysicalPostCode As String
            Get
                Return GetProperty(_PhysicalPostCodeProperty)
            End Get
            Set(value As String)
                SetProperty(_PhysicalPostCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PhysicalCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalCountry)

        <StringLength(20)>
        Public Property PhysicalCountry As String
            Get
                Return GetProperty(_PhysicalCountryProperty)
            End Get
            Set(value As String)
                SetProperty(_PhysicalCountryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The postal fields carry the same limits and rules as the physical ones. The same shared
        ''' rule methods check both sets and tell them apart by e.PropertyName.
        ''' </summary>
        Private Shared ReadOnly _PostalAddressLine1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalAddressLine1)

        <Required>
        <StringLength(38)>
        Public Property PostalAddressLine1 As String
            Get
                Return GetProperty(_PostalAddressLine1Property)
            End Get
            Set(value As String)
                SetProperty(_PostalAddressLine1Property, value)
            End Set
        End Property

        Private Shared ReadOnly _PostalAddressLine2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalAddressLine2)

        <StringLength(38)>
        Public Property PostalAddressLine2 As String
            Get
                Return GetProperty(_PostalAddressLine2Property)
            End Get
            Set(value As String)
                SetProperty(_PostalAddressLine2Property, value)
            End Set
        End Property

        Private Shared ReadOnly _PostalSuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalSuburb)

        <Required>
        <StringLength(27)>
        Public Property PostalSuburb As String
            Get
                Return GetProperty(_PostalSuburbProperty)
            End Get
            Set(value As String)
                SetProperty(_PostalSuburbProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PostalStateProperty As PropertyInfo(Of TaxablePaymentStateLocations) = RegisterProperty(Of TaxablePaymentStateLocations)(Function(c) c.PostalState)

        <Required>
        Public Property PostalState As TaxablePaymentStateLocations
            Get
                Return GetProperty(_PostalStateProperty)
            End Get
            Set(value As TaxablePaymentStateLocations)
                SetProperty(_PostalStateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PostalPostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalPostCode)

        <Required>
        <StringLength(4)>
        Public Property PostalPostCode As String
            Get
                Return GetProperty(_PostalPostCodeProperty)
            End Get
            Set(value As String)
                SetProperty(_PostalPostCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PostalCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalCountry)

        <StringLength(20)>
        Public Property PostalCountry As String
            Get
                Return GetProperty(_PostalCountryProperty)
            End Get
            Set(value As String)
                SetProperty(_PostalCountryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Limited to 12 characters here although the export field is 15 wide, and
        ''' ValidatePhoneNumber also checks its shape.
        ''' </summary>
        Private Shared ReadOnly _PhoneNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhoneNumber)

        <StringLength(12)>
        Public Property PhoneNumber As String
            Get
                Return GetProperty(_PhoneNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_PhoneNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _FaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FaxNumber)

        <StringLength(12)>
        Public Property FaxNumber As String
            Get
                Return GetProperty(_FaxNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_FaxNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Checked against the shared email pattern. Its limit of 76 matches the email field in the
        ''' supplier and payer records.
        ''' </summary>
        Private Shared ReadOnly _EmailAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EmailAddress)

        <StringLength(76)>
        <RegularExpression(RegExPatterns.Email)>
        Public Property EmailAddress As String
            Get
                Return GetProperty(_EmailAddressProperty)
            End Get
            Set(value As String)
                SetProperty(_EmailAddressProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Up to 30 characters may be stored, but the export removes spaces and keeps only the
        ''' first 11 characters, so a spaced value such as "12 345 678 901" still fits.
        ''' </summary>
        Private Shared ReadOnly _CompanyABNProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CompanyABN)

        <Required>
        <StringLength(30)>
        Public Property CompanyABN As String
            Get
                Return GetProperty(_CompanyABNProperty)
            End Get
            Set(value As String)
                SetProperty(_CompanyABNProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Any value other than Custom makes CanWriteProperty refuse direct writes to StartDate and
        ''' EndDate. Changing it also reloads the lines and renames the file through FilterChanged.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal Value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Used as the filter for the line list query and sent along with the archive;
        ''' DataPortal_Create starts it at "-2". OnChildChanged raises a change on this property, so
        ''' its rules also serve to revalidate the payee lines after a line edit.
        ''' </summary>
        Private Shared ReadOnly _TaxCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodes)
        Public Property TaxCodes As String
            Get
                Return GetProperty(_TaxCodesProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_TaxCodesProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True on create. A test run writes T in the first supplier record and makes
        ''' ArchiveExportFile return without storing anything.
        ''' </summary>
        Private Shared ReadOnly _TestRunProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TestRun)
        Public Property TestRun As Boolean
            Get
                Return GetProperty(_TestRunProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_TestRunProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Set by FilterChanged whenever PeriodChoice changes, and FileExists warns when the
        ''' combined path already exists.
        ''' </summary>
        Private Shared ReadOnly _FileNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileName)
        <Required>
        Public Property FileName As String
            Get
                Return GetProperty(_FileNameProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_FileNameProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Must name an existing directory to pass PathExists. A change also rechecks FileName, so
        ''' the overwrite warning follows the new folder.
        ''' </summary>
        Private Shared ReadOnly _FileFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileFolder)
        <Required>
        Public Property FileFolder As String
            Get
                Return GetProperty(_FileFolderProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_FileFolderProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Recombined on every read, so it always reflects the current folder and name. Both the
        ''' export and the archive steps use it.
        ''' </summary>
        Public ReadOnly Property FullFilePath As String
            Get
                Return Path.Combine(FileFolder, FileName)
            End Get
        End Property

        ''' <summary>
        ''' Read-only to callers. FilterChanged and ReloadList replace the whole list through
        ''' SetProperty rather than editing it in place.
        ''' </summary>
        Private Shared ReadOnly _TransactionLinesProperty As PropertyInfo(Of TaxablePaymentsLineList) = RegisterProperty(Of TaxablePaymentsLineList)(Function(c) c.TransactionLines)
        Public ReadOnly Property TransactionLines() As TaxablePaymentsLineList
            Get
                Return GetProperty(_TransactionLinesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Property security checks are bypassed whenever CanAccess returns True.
        ''' </summary>
        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                Return CanAccess()
            End Get
        End Property

#Region "methods"

        ''' <summary>
        ''' Sets Include to False on every included line. ToList materializes the filtered lines so
        ''' that List.ForEach can run over them.
        ''' </summary>
        Public Sub UnSelectAll()
            TransactionLines.Where(Function(o) o.Include = True).ToList.ForEach(Sub(o) o.Include = False)

        End Sub

        ''' <summary>
        ''' The mirror of UnSelectAll: every excluded line becomes included, so the export writes
        ''' all lines.
        ''' </summary>
        Public Sub SelectAll()
            TransactionLines.Where(Function(o) o.Include = False).ToList.ForEach(Sub(o) o.Include = True)
        End Sub

        ''' <summary>
        ''' Rebuilds the line list on demand from the current dates and tax codes, using the same
        ''' query as FilterChanged. The old line objects, with their Include choices, are replaced
        ''' by freshly loaded lines.
        ''' </summary>
        Public Sub ReloadList()

            SetProperty(_TransactionLinesProperty, TaxablePaymentsLineList.GetList(StartDate, EndDate, TaxCodes))
        End Sub

#End Region

#End Region

#Region "business methods"

        ''' <summary>
        ''' StartDate and EndDate are writable only when PeriodChoice is Custom, and for every other
        ''' choice writes to them are refused. All other properties fall through to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_StartDateProperty.Name) OrElse propertyName.Equals(_EndDateProperty.Name) Then
                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Registers the rules, and the dependency links that make a change to one property re-run
        ''' another's rules. AddDependentProperty(a, b) means a change to a also checks b, so
        ''' PeriodChoice reaches TaxCodes and TaxCodes reaches StartDate. Within each address, the
        ''' country, state and post code each recheck the other two. The number passed to AddRule
        ''' sets the rule's priority among the rules on the same property.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            Dim rules As ValidationRules = ValidationRules
            ' The shared date-range rules receive UpdatePeriodChoice, which runs the period change
            ' with property checks bypassed.
            Calvefen.Vision.Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of TaxablePayments)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            ' FilterChanged is attached to both PeriodChoice and TaxCodes, so either change
            ' reloads the line list. ValidatePayeeDataRecords is also attached to TaxCodes, so the
            ' TaxCodes change raised by OnChildChanged re-runs it after a line edit.
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf FilterChanged, _PeriodChoiceProperty, 2)
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf FilterChanged, _TaxCodesProperty, 2)
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf FileExists, _FileNameProperty, 1)
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf PathExists, _FileFolderProperty, 1)

            ValidationRules.AddDependentProperty(_TaxCodesProperty, _StartDateProperty)
            ValidationRules.AddDependentProperty(_PeriodChoiceProperty, _TaxCodesProperty)

            ValidationRules.AddDependentProperty(_FileFolderProperty, _FileNameProperty)

            'Validation Rules
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf CheckTaxNumber, _CompanyABNProperty)
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf ValidatePhoneNumber, _PhoneNumberProperty)
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf ValidateFaxNumber, _FaxNumberProperty)

            'Physical Address
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf CountryRequired, _PhysicalCountryProperty)
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf ValidatePostCode, _PhysicalPostCodeProperty)
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf ValidateState, _PhysicalStateProperty)

            'Postal Address
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf CountryRequired, _PostalCountryProperty)
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf ValidatePostCode, _PostalPostCodeProperty)
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf ValidateState, _PostalStateProperty)

            'Check that the Payee Data list is valid
            ValidationRules.AddRule(Of TaxablePayments)(AddressOf ValidatePayeeDataRecords, _TaxCodesProperty, 3)

            'Dependent Properties
            'Physical Address Dependents
            ValidationRules.AddDependentProperty(_PhysicalStateProperty, _PhysicalCountryProperty)
            ValidationRules.AddDependentProperty(_PhysicalPostCodeProperty, _PhysicalCountryProperty)

            ValidationRules.AddDependentProperty(_PhysicalCountryProperty, _PhysicalStateProperty)
            ValidationRules.AddDependentProperty(_PhysicalPostCodeProperty, _PhysicalStateProperty)

            ValidationRules.AddDependentProperty(_PhysicalCountryProperty, _PhysicalPostCodeProperty)
            ValidationRules.AddDependentProperty(_PhysicalStateProperty, _PhysicalPostCodeProperty)


            'Postal Address Dependents
            ValidationRules.AddDependentProperty(_PostalStateProperty, _PostalCountryProperty)
            ValidationRules.AddDependentProperty(_PostalPostCodeProperty, _PostalCountryProperty)

            ValidationRules.AddDependentProperty(_PostalCountryProperty, _PostalStateProperty)
            ValidationRules.AddDependentProperty(_PostalPostCodeProperty, _PostalStateProperty)

            ValidationRules.AddDependentProperty(_PostalCountryProperty, _PostalPostCodeProperty)
            ValidationRules.AddDependentProperty(_PostalStateProperty, _PostalPostCodeProperty)

        End Sub
        ''' <summary>
        ''' Fails when lines exist but none is included, or when any included line is invalid. An
        ''' empty list passes, so the check only bites once lines have been loaded, and invalid
        ''' lines that are excluded do not fail it.
        ''' </summary>
        Public Shared Function ValidatePayeeDataRecords(ByVal Target As TaxablePayments, ByVal e As RuleArgs) As Boolean
            If Target.TransactionLines.Count > 0 Then
                If Not Target.TransactionLines.Any(Function(obj) obj.Include = True) Then
                    e.Description = "There are no selected payee records."
                    e.Severity = RuleSeverity.Error
                    Return False
                End If

                If Target.TransactionLines.Any(Function(obj) obj.Include = True AndAlso Not obj.IsValid) Then
                    e.Description = "There are invalid payee records."
                    e.Severity = RuleSeverity.Error
                    Return False
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Checks only a changed, non-empty ABN, delegating to the shared tax-number rule. An empty
        ''' value passes here and is left to the Required attribute.
        ''' </summary>
        Public Shared Function CheckTaxNumber(ByVal target As TaxablePayments, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' This guard, repeated in most rules here, makes the rule pass whenever the object's
            ' rule state is anything other than PropertyHasChanged.
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If Not String.IsNullOrEmpty(target.CompanyABN) Then
                Return CountryRules.ValidTaxFileNumber(target, e)
            Else
                Return True
            End If
        End Function
        ''' <summary>
        ''' Checks the physical or postal post code, chosen by e.PropertyName. The trimmed value
        ''' must be four characters long and accepted by IsNumeric, and it must be 9999 when the
        ''' matching state is OTH. Examples: "3000" passes, "300" and "30a0" fail, and "3000" with
        ''' state OTH fails.
        ''' </summary>
        Private Shared Function ValidatePostCode(ByVal target As TaxablePayments, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If e.PropertyName.Equals(_PhysicalPostCodeProperty.Name) Then
                If Not IsNumeric(target.PhysicalPostCode) OrElse target.PhysicalPostCode.Trim.Length <> 4 Then
                    e.Description = "PostCode can only be a 4 digit number."
                    Return False
                End If
                If target.PhysicalState = TaxablePaymentStateLocations.OTH AndAlso target.PhysicalPostCode <> "9999" Then
                    e.Description = "PostCode can only be '9999' for State 'OTH'."
                    Return False
                End If
            ElseIf e.PropertyName.Equals(_PostalPostCodeProperty.Name) Then
                If Not IsNumeric(target.PostalPostCode) OrElse target.PostalPostCode.Trim.Length <> 4 Then
                    e.Description = "PostCode can only be a 4 digit number."
                    Return False
                End If
                If target.PostalState = TaxablePaymentStateLocations.OTH AndAlso target.PostalPostCode <> "9999" Then
                    e.Description = "PostCode can only be '9999' for State 'OTH'."
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reloads the changed state property with its enum member name and, for OTH, loads 9999
        ''' into the matching post code. LoadProperty raises no rules itself, so the post code is
        ''' rechecked only through the state-to-post-code dependency. Any exception from either load
        ''' becomes the "State value is invalid." message.
        ''' </summary>
        Private Shared Function ValidateState(ByVal target As TaxablePayments, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            Try
                If e.PropertyName.Equals(_PhysicalStateProperty.Name) Then
                    target.LoadProperty(CType(_PhysicalStateProperty, Csla.Core.IPropertyInfo), [Enum].GetName(GetType(TaxablePaymentStateLocations), target.PhysicalState))
                    If target.PhysicalState = TaxablePaymentStateLocations.OTH Then
                        target.LoadProperty(Of String)(_PhysicalPostCodeProperty, "9999")
                    End If
                ElseIf e.PropertyName.Equals(_PostalStateProperty.Name) Then
                    target.LoadProperty(CType(_PostalStateProperty, Csla.Core.IPropertyInfo), [Enum].GetName(GetType(TaxablePaymentStateLocations), target.PostalState))
                    If target.PostalState = TaxablePaymentStateLocations.OTH Then
                        target.LoadProperty(Of String)(_PostalPostCodeProperty, "9999")
                    End If
                End If
            Catch ex As System.Exception
                e.Description = "State value is invalid."
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Accepts an empty number, or one containing either a two-four-four or a four-three-three
        ''' digit grouping with spaces, where the first group may be bracketed. The patterns are
        ''' unanchored, so a match anywhere in the text is enough. For example, "(02) 1234 5678" and
        ''' "1300 123 456" pass, while "12345678" fails because both patterns need a space.
        ''' </summary>
        Private Shared Function ValidatePhoneNumber(ByVal target As TaxablePayments, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If Not String.IsNullOrEmpty(target.PhoneNumber) Then
                If Not System.Text.RegularExpressions.Regex.Match(target.PhoneNumber, "\(?(\d{2})\)? ?(\d{4}) (\d{4})").Success AndAlso Not System.Text.RegularExpressions.Regex.Match(target.PhoneNumber, "\(?(\d{4})\)? ?(\d{3}) (\d{3})").Success Then
                    e.Severity = RuleSeverity.Error
                    e.Description = "The phone number must be in the format 'XX XXXX XXXX' or 'XXXX XXX XXX'."
                    Return False
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Accepts only the two-four-four grouping, so "1300 123 456" passes as a phone number but
        ''' fails as a fax number.
        ''' </summary>
        Private Shared Function ValidateFaxNumber(ByVal target As TaxablePayments, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If Not String.IsNullOrEmpty(target.FaxNumber) Then
                If Not System.Text.RegularExpressions.Regex.Match(target.FaxNumber, "\(?(\d{2})\)? ?(\d{4}) (\d{4})").Success Then
                    e.Severity = RuleSeverity.Error
                    e.Description = "The fax number must be in the format 'XX XXXX XXXX'."
                    Return False
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Reloads the lines through SetProperty for the current dates and tax codes, which raises
        ''' the usual change notification. After a period change, it also renames the file to TPAR
        ''' followed by EndDate as yyyy-MM-dd. The child-edit flag is consumed by the first run that
        ''' sees it, and only that run skips the reload.
        ''' </summary>
        Private Shared Function FilterChanged(ByVal target As TaxablePayments, _
                                           ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

            If target._blnCheckingChildren Then
                target._blnCheckingChildren = False
                Return True
            End If
            target.SetProperty(_TransactionLinesProperty, TaxablePaymentsLineList.GetList(target.StartDate, target.EndDate, target.TaxCodes))
            If e.PropertyName.Equals(_PeriodChoiceProperty.Name) Then
                target.FileName = String.Format("TPAR{0}", target.EndDate.ToString("yyyy-MM-dd"))
            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs the shared period-change rule inside BypassPropertyChecks, so any property writes
        ''' it makes skip authorization and rule checks. That includes the CanWriteProperty refusal
        ''' of StartDate and EndDate for choices other than Custom.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As TaxablePayments, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return Calvefen.Vision.Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' Uses warning severity, so saving is still allowed, and File.CreateText in
        ''' ProduceExportFile then overwrites the existing file.
        ''' </summary>
        Private Shared Function FileExists(ByVal target As TaxablePayments, ByVal e As RuleArgs) As Boolean
            e.Description = "This file already exists and will be overridden"
            e.Severity = RuleSeverity.Warning
            Return Not File.Exists(target.FullFilePath)
        End Function
        ''' <summary>
        ''' Uses error severity, so the object stays invalid until FileFolder names an existing
        ''' directory.
        ''' </summary>
        Private Shared Function PathExists(ByVal target As TaxablePayments, ByVal e As RuleArgs) As Boolean
            e.Description = "This path does not exist"
            e.Severity = RuleSeverity.Error
            Return IO.Directory.Exists(target.FileFolder)
        End Function

        ''' <summary>
        ''' Requires a non-blank country when the matching post code is 9999 or the state is OTH,
        ''' and the physical and postal branches test the same conditions. Example: state OTH with
        ''' an empty country fails, and with a country set it passes.
        ''' </summary>
        Private Shared Function CountryRequired(ByVal target As TaxablePayments, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True
            If e.PropertyName.Equals(_PhysicalCountryProperty.Name) Then
                If (target.PhysicalPostCode = "9999" OrElse target.PhysicalState = TaxablePaymentStateLocations.OTH) AndAlso target.PhysicalCountry.Trim = "" Then
                    e.Description = "Country is required for Post Code '9999'."
                    e.Severity = RuleSeverity.Error
                    Return False
                End If
            ElseIf e.PropertyName.Equals(_PostalCountryProperty.Name) Then
                If target.PostalPostCode = "9999" OrElse target.PostalState = TaxablePaymentStateLocations.OTH Then
                    If target.PostalCountry.Trim = "" Then
                        e.Description = "Country is required for Post Code '9999'."
                        e.Severity = RuleSeverity.Error
                        Return False
                    End If
                End If
            End If
            Return True
        End Function
#End Region

#Region "factory methods"
        ''' <summary>
        ''' The only way to obtain an instance here, since the constructor is private.
        ''' DataPortal.Create runs DataPortal_Create to fill in the defaults.
        ''' </summary>
        Public Shared Function NewObject() As TaxablePayments
            Return DataPortal.Create(Of TaxablePayments)()
        End Function

        Private Sub New()


        End Sub


        ''' <summary>
        ''' Prefills the payer details from the company record. Most values use LoadProperty, which
        ''' runs no rules. The address lines go through SplitAddress, whose ByRef arguments are
        ''' properties and so are written back through their setters after the call. States are
        ''' parsed case-insensitively, and an unparsable state leaves the property unloaded.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            Dim comp = Common.Company.GetObject()
            LoadProperty(_CompanyNameProperty, comp.CompanyName)
            LoadProperty(_ContactNameProperty, String.Empty)
            LoadProperty(_PhoneNumberProperty, comp.Telephone1)
            LoadProperty(_FaxNumberProperty, comp.FaxNumber)
            LoadProperty(_EmailAddressProperty, comp.EmailAddress)
            LoadProperty(_CompanyABNProperty, comp.CompanyNumber)

            SplitAddress(comp.PhysicalAddress.Street, PhysicalAddressLine1, PhysicalAddressLine2)
            LoadProperty(_PhysicalSuburbProperty, comp.PhysicalAddress.Suburb)
            LoadProperty(_PhysicalPostCodeProperty, comp.PhysicalAddress.PostCode)
            LoadProperty(_PhysicalCountryProperty, comp.PhysicalAddress.Country)
            Dim physicalTempState As TaxablePaymentStateLocations
            If [Enum].TryParse(comp.PhysicalAddress.State, True, physicalTempState) Then
                LoadProperty(_PhysicalStateProperty, physicalTempState)
            End If

            SplitAddress(comp.PostalAddress.Street, PostalAddressLine1, PostalAddressLine2)
            LoadProperty(_PostalSuburbProperty, comp.PostalAddress.Suburb)
            LoadProperty(_PostalPostCodeProperty, comp.PostalAddress.PostCode)
            LoadProperty(_PostalCountryProperty, comp.PostalAddress.Country)
            Dim postalTempState As TaxablePaymentStateLocations
            If [Enum].TryParse(comp.PostalAddress.State, True, postalTempState) Then
                LoadProperty(_PostalStateProperty, postalTempState)
            End If

            ' A new object defaults to a test run, the current year and tax codes "-2", so an
            ' export saved without changes is not archived.
            LoadProperty(_TestRunProperty, True)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentYear)
            LoadProperty(_TaxCodesProperty, "-2")

            ' Checks the PeriodChoice rules, and through its dependency the TaxCodes rules, only
            ' after every default above has been loaded. Whether FilterChanged reloads lines here
            ' depends on the rule state the base class reports.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules(_TransactionLinesProperty)

            MyBase.DataPortal_Create()
        End Sub


        ''' <summary>
        ''' Fetching, updating and deleting are not supported, and each of them throws
        ''' NotImplementedException.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TaxablePayments, Integer))

            Throw New NotImplementedException("DataPortal_Fetch not implemented for Taxable Payments")
        End Sub

        ''' <summary>
        ''' For a change in any TaxablePaymentsLine, it sets the child flag and signals a TaxCodes
        ''' change. That change re-runs the rules attached to TaxCodes: ValidatePayeeDataRecords
        ''' sees the new selection, and FilterChanged consumes the flag without reloading.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            If e.ChildObject IsNot Nothing AndAlso TypeOf (e.ChildObject) Is TaxablePaymentsLine Then
                _blnCheckingChildren = True
                PropertyHasChanged(_TaxCodesProperty.Name)
            End If

            MyBase.OnChildChanged(e)
        End Sub

        ''' <summary>
        ''' Saving a new object runs the export. GetData loads the header sets, ProduceExportFile
        ''' writes the file from them and ArchiveExportFile reads that file back, so the order
        ''' cannot change. Any failure is wrapped in a new Exception; the inner Catch handles only
        ''' IOException, so the wrapper propagates and the transaction scope does not complete. The
        ''' file already written to disk is not part of that transaction.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()

            Try

                GetData()
                ProduceExportFile()
                ArchiveExportFile()

            Catch ex As System.Exception
                Try
                    Throw New System.Exception("Error occured while processing taxable payments", ex)
                Catch ioEx As System.IO.IOException

                End Try
            End Try

        End Sub

        ''' <summary>
        ''' Saving an object that has already been inserted reaches this method and throws.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            Throw New NotImplementedException("DataPortal_Update not implemented for Taxable Payments")

        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of TaxablePayments, Integer))

            Throw New NotImplementedException("DataPortal_Delete not implemented for Taxable Payments")
        End Sub

#End Region

    End Class


End Namespace
