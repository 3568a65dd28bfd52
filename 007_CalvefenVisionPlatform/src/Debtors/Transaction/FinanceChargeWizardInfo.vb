' Holds one customer row of the finance charge wizard: the account, its outstanding amount and
' interest rate, the charge to raise, and whether the output is printed or emailed. Rows come
' either from a data reader through GetObject and Child_Fetch, or from explicit values through
' NewObject and Child_Create, both via the CSLA child data portal. Three validation rules check
' the email list, the customer's credit position and the reference. Each rule reads customer
' details that are loaded lazily on first use. The credit rule also clears Include, and
' CanWriteProperty then blocks re-ticking it while that rule is broken as an error.
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports System.Text.RegularExpressions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors.Enquiry.Queries
Imports Calvefen.Vision.Platform.Debtors.Enquiry

Namespace Debtors.Transaction


    ''' <summary>
    ''' Serializable is needed because CSLA moves business objects through the data portal by
    ''' serialization; instances are built only through the child portal factory methods below.
    ''' </summary>
    <Serializable()> _
    Public Class FinanceChargeWizardInfo

        Inherits CalvefenBusinessBase(Of FinanceChargeWizardInfo)

#Region " Properties "

        ''' <summary>
        ''' Id is filled from the reader's TransactionId column on fetch and from GetNextId on
        ''' create, so a fetched row starts with Id equal to TransactionId until TransactionId is
        ''' reassigned.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_idProperty)
            End Get
        End Property
        Public ReadOnly Property SourceId() As Integer
            Get
                Return GetProperty(_sourceIdProperty)
            End Get
        End Property
        Public ReadOnly Property CustomerId() As Integer
            Get
                Return GetProperty(_customerIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The first read fetches the customer's detail record by CustomerId and stores it in the
        ''' field manager; later reads return that stored object without fetching again. CustomerId
        ''' must therefore be loaded before this is first read, and all three validation rules read
        ''' it.
        ''' </summary>
        Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                If Not FieldManager.FieldExists(_CustomerDetailsProperty) Then
                    LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(CustomerId))
                End If
                Return GetProperty(_CustomerDetailsProperty)
            End Get
        End Property
        Public ReadOnly Property AccountNumber() As String
            Get
                Return GetProperty(_accountNumberProperty)
            End Get
        End Property
        Public ReadOnly Property AccountName() As String
            Get
                Return GetProperty(_accountNameProperty)
            End Get
        End Property
        Public Property EmailAddress() As String
            Get
                Return GetProperty(_emailAddressProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_emailAddressProperty, value)
            End Set
        End Property
        Public Property EmailedOutput() As Boolean
            Get
                Return GetProperty(_emailedOutputProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_emailedOutputProperty, value)
            End Set
        End Property
        Public Property PrintedOutput() As Boolean
            Get
                Return GetProperty(_printedOutputProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_printedOutputProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' SetProperty consults CanWriteProperty below, so while the credit-limit rule is broken
        ''' with Error severity an assignment here is refused.
        ''' </summary>
        Public Property Include() As Boolean
            Get
                Return GetProperty(_includeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_includeProperty, value)
            End Set
        End Property
        Public Property FinanceChargeAmount() As Decimal
            Get
                Return GetProperty(_financeChargeAmountProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_financeChargeAmountProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' OsAmount and InterestRate are loaded only in Child_Fetch, from the OsAmt and
        ''' InterestRate columns; rows built by NewObject keep their default values.
        ''' </summary>
        Public ReadOnly Property OsAmount() As Decimal
            Get
                Return Me.GetProperty(_osAmountProperty)
            End Get
        End Property
        Public ReadOnly Property InterestRate() As Decimal
            Get
                Return Me.GetProperty(_interestRateProperty)
            End Get
        End Property
        Public Property Quantity() As Decimal
            Get
                Return GetProperty(_quantityProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_quantityProperty, value)
            End Set
        End Property
        Public Property Description() As String
            Get
                Return GetProperty(_descriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_descriptionProperty, value)
            End Set
        End Property
        Public Property AccountId() As Integer
            Get
                Return GetProperty(_accountIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_accountIdProperty, value)
            End Set
        End Property
        Public Property Project() As Integer
            Get
                Return GetProperty(_projectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_projectProperty, value)
            End Set
        End Property
        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_analysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_analysisCodeProperty, value)
            End Set
        End Property
        Public Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_salesRepresentativeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_salesRepresentativeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Carries a 25-character length attribute; ReferenceRequired below also demands a
        ''' non-blank value for customers flagged as needing one.
        ''' </summary>
        <StringLength(25)> _
        Public Property Reference() As String
            Get
                Return GetProperty(_referenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_referenceProperty, value)
            End Set
        End Property
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_auditNoProperty)
            End Get
        End Property
        Public Property TransactionId() As Integer
            Get
                Return GetProperty(_transactionIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_transactionIdProperty, value)
            End Set
        End Property
        Public Property TaxCodeId() As Integer
            Get
                Return GetProperty(_TaxCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxCodeIdProperty, value)
            End Set
        End Property

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Only Include is locked. If any broken rule whose name contains ValidateOverCreditLimit
        ''' has Error severity, writes to Include are refused. Every other property falls through to
        ''' the base check, and so does Include when the breach is only a warning.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_includeProperty.Name) Then
                If Me.BrokenRulesCollection.Any(Function(r) r.RuleName.Contains("ValidateOverCreditLimit") AndAlso r.Severity = Csla.Validation.RuleSeverity.Error) Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' CanEmail is attached to EmailAddress, so it runs when the address changes.
            ValidationRules.AddRule(AddressOf CanEmail, _emailAddressProperty)
            ' The credit-limit rule is attached to the read-only AccountNumber, so no edit
            ' triggers it; it runs when rules for that property or for the whole object are
            ' checked.
            ValidationRules.AddRule(AddressOf ValidateOverCreditLimit, _accountNumberProperty)
            ValidationRules.AddRule(AddressOf ReferenceRequired, _referenceProperty)
            ' EmailedOutput and Include both decide whether the address is checked at all, so
            ' changing either reruns the EmailAddress rules.
            ValidationRules.AddDependentProperty(_emailedOutputProperty, _emailAddressProperty)
            ValidationRules.AddDependentProperty(_includeProperty, _emailAddressProperty)
        End Sub

        Private Shared Function CanEmail(ByVal target As FinanceChargeWizardInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim emailAddress As String = target.EmailAddress.Trim
            If target.Include AndAlso target.EmailedOutput() Then
                If String.IsNullOrWhiteSpace(emailAddress) OrElse emailAddress.First() = ";"c OrElse emailAddress.Last() = ";"c Then
                    e.Description = "Invalid email address"
                    Return False
                Else
                    For Each email As String In Split(target.EmailAddress, ";")
                        If Not Regex.Match(email.Trim, HelperFunctions.GetRegExPattern(RegExPatterns.Email)).Success Then
                            e.Description = "An email address is not in the correct format"
                            Return False
                        End If
                    Next
                End If
            End If
            Return True
        End Function


        ''' <summary>
        ''' Skips the check when the customer details are not valid. Otherwise, for a customer with
        ''' a positive credit limit, it sums ForeignOutstanding over that customer's PostDR rows and
        ''' compares the total with the limit. A limit of zero or less disables the check. For
        ''' example, a limit of 1000 with a total of 1200 breaks the rule, while a total of exactly
        ''' 1000 passes.
        ''' </summary>
        Private Shared Function ValidateOverCreditLimit(ByVal target As FinanceChargeWizardInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not target.CustomerDetails.IsValid Then Return True
            If target.CustomerDetails.CreditLimit > 0 AndAlso ScalarCommand.Execute(Of Decimal)( _
                String.Format("SELECT SUM({0}) FROM {1} WHERE {2} = @CustomerId", "ForeignOutstanding", "[trn].[PostDR]", "CustomerId"), "@CustomerId", target.CustomerId) > target.CustomerDetails.CreditLimit Then
                ' Users allowed the SalesInvoice CreditWarning object get a warning and may tick
                ' the row again. Others get an error, which CanWriteProperty uses to lock Include.
                If Security.Principal.CurrentPrincipal().CanAccessObject(String.Format("{0}.{1}", GetType(SalesInvoice).FullName, "CreditWarning")) Then
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    e.Description = "Customer has exceeded their credit limit!"
                Else
                    e.Severity = Csla.Validation.RuleSeverity.Error
                    e.Description = "Customer has exceeded their credit limit and cannot be included in the finance charge wizard!"
                End If
                ' Include is cleared with LoadProperty, which bypasses CanWriteProperty and the
                ' rules. The explicit change notification lets bound views show the unticked row.
                ' This happens on every run that finds the customer over the limit, whatever the
                ' severity.
                target.LoadProperty(_includeProperty, False)
                target.OnPropertyChanged(_includeProperty.Name)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Fails only when three things hold: the customer details are valid, the customer is
        ''' flagged as requiring a reference, and Reference is null, empty or whitespace.
        ''' </summary>
        Private Shared Function ReferenceRequired(ByVal target As FinanceChargeWizardInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.CustomerDetails.IsValid AndAlso target.CustomerDetails.ReferenceRequired AndAlso String.IsNullOrWhiteSpace(target.Reference) Then
                e.Description = "Reference requires a value"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private so instances come only through the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
            'Default Constructor
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Delegates to the child data portal, which creates the instance and calls Child_Fetch to
        ''' read the reader's current row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As FinanceChargeWizardInfo
            Return DataPortal.FetchChild(Of FinanceChargeWizardInfo)(edr)
        End Function

        ''' <summary>
        ''' The arguments reach Child_Create in the same order, because the data portal matches the
        ''' call to Child_Create by its parameters. A change to either signature must be mirrored in
        ''' the other.
        ''' </summary>
        Friend Shared Function NewObject(ByVal CustomerId As Integer, ByVal AccountNumber As String, ByVal AccountName As String, ByVal EmailAddress As String, _
        ByVal PrintedOutput As Boolean, ByVal EmailedOutput As Boolean, ByVal Include As Boolean, ByVal Quantity As Decimal, ByVal FinanceChargeAmount As Decimal, _
        ByVal FinanceChargeMessage As String, ByVal Project As Integer, ByVal AnalysisCode As Integer, ByVal SalesRepresentative As Integer, ByVal TaxCodeId As Integer, ByVal Reference As String) As FinanceChargeWizardInfo
            Return DataPortal.CreateChild(Of FinanceChargeWizardInfo)(CustomerId, AccountNumber, AccountName, EmailAddress, PrintedOutput, EmailedOutput, Include, Quantity, FinanceChargeAmount, FinanceChargeMessage, Project, AnalysisCode, SalesRepresentative, TaxCodeId, Reference)
        End Function

        ''' <summary>
        ''' Get Data 
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks></remarks>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' Id and TransactionId both come from the TransactionId column.
                LoadProperty(_idProperty, .GetInteger("TransactionId"))
                LoadProperty(_transactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_sourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_customerIdProperty, .GetInteger("CustomerId"))
                LoadProperty(_accountNumberProperty, .GetString("Code"))
                LoadProperty(_accountNameProperty, .GetString("Name"))
                ' CustomerId must be loaded on the line above first, because this call reads the
                ' CustomerId property to find the customer's email list.
                LoadProperty(_emailAddressProperty, ContactInfoList.GetEmailList(Core.Enumerations.TransactionType.SalesInvoice, CustomerId))
                ' The output choice follows from the email list: a customer with no address is
                ' printed and one with any address is emailed, so exactly one of the two starts
                ' true.
                LoadProperty(_printedOutputProperty, String.IsNullOrWhiteSpace(EmailAddress))
                LoadProperty(_emailedOutputProperty, Not String.IsNullOrWhiteSpace(EmailAddress))
                ' Every fetched row starts included with a quantity of one. FinanceChargeAmount,
                ' Description and the project, analysis, sales representative and tax fields are
                ' not read from the reader and keep their defaults.
                LoadProperty(_includeProperty, True)
                LoadProperty(_quantityProperty, 1)
                LoadProperty(_osAmountProperty, .GetDecimal("OsAmt"))
                LoadProperty(_referenceProperty, .GetString("Reference"))
                LoadProperty(_auditNoProperty, .GetString("AuditNo"))
                LoadProperty(_interestRateProperty, .GetDecimal("InterestRate"))
            End With
        End Sub

        Private Sub Child_Create(ByVal CustomerId As Integer, ByVal AccountNumber As String, ByVal AccountName As String, ByVal EmailAddress As String, _
       ByVal PrintedOutput As Boolean, ByVal EmailedOutput As Boolean, ByVal Include As Boolean, ByVal Quantity As Decimal, ByVal FinanceChargeAmount As Decimal, _
       ByVal FinanceChargeMessage As String, ByVal Project As Integer, ByVal AnalysisCode As Integer, ByVal SalesRepresentative As Integer, ByVal TaxCodeId As Integer, ByVal Reference As String)
            ' Id comes from GetNextId rather than a column. TransactionId, SourceId, OsAmount,
            ' InterestRate and AuditNo are not set on this path.
            LoadProperty(_idProperty, GetNextId())
            LoadProperty(_customerIdProperty, CustomerId)
            LoadProperty(_accountNumberProperty, AccountNumber)
            LoadProperty(_accountNameProperty, AccountName)
            LoadProperty(_emailAddressProperty, EmailAddress)
            LoadProperty(_printedOutputProperty, PrintedOutput)
            LoadProperty(_emailedOutputProperty, EmailedOutput)
            LoadProperty(_includeProperty, Include)
            LoadProperty(_quantityProperty, Quantity)
            LoadProperty(_financeChargeAmountProperty, FinanceChargeAmount)
            LoadProperty(_descriptionProperty, FinanceChargeMessage)
            LoadProperty(_projectProperty, Project)
            LoadProperty(_analysisCodeProperty, AnalysisCode)
            LoadProperty(_salesRepresentativeProperty, SalesRepresentative)
            LoadProperty(_TaxCodeIdProperty, TaxCodeId)
            LoadProperty(_referenceProperty, Reference)
            ' The base create is called only after every field is loaded, so whatever it runs sees
            ' the caller's values rather than defaults.
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Field Declarations "

        ''' <summary>
        ''' Each field registers its property with CSLA through a lambda naming the public property.
        ''' The getters and setters above use these fields to store values in the field manager, and
        ''' CanWriteProperty and the rules refer to them by name.
        ''' </summary>
        Private Shared ReadOnly _idProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _sourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
        Private Shared ReadOnly _customerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
        ''' <summary>
        ''' Neither Child_Fetch nor Child_Create loads this field; it exists only after the lazy
        ''' CustomerDetails getter first runs.
        ''' </summary>
        Private Shared ReadOnly _CustomerDetailsProperty As PropertyInfo(Of CustomerDetailInfo) = RegisterProperty(Of CustomerDetailInfo)(Function(c) c.CustomerDetails)
        Private Shared ReadOnly _accountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
        Private Shared ReadOnly _accountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountName)
        Private Shared ReadOnly _emailAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EmailAddress)
        Private Shared ReadOnly _emailedOutputProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EmailedOutput)
        Private Shared ReadOnly _printedOutputProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PrintedOutput)
        ''' <summary>
        ''' The name registered here is the one CanWriteProperty compares against to decide whether
        ''' Include is locked.
        ''' </summary>
        Private Shared ReadOnly _includeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
        Private Shared ReadOnly _financeChargeAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.FinanceChargeAmount)
        Private Shared ReadOnly _osAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.OsAmount)
        Private Shared ReadOnly _interestRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InterestRate)
        Private Shared ReadOnly _quantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Private Shared ReadOnly _descriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _accountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountId)
        Private Shared ReadOnly _projectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Private Shared ReadOnly _analysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _salesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Private Shared ReadOnly _referenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _auditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Private Shared ReadOnly _transactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Private Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCodeId)

#End Region

    End Class

End Namespace
