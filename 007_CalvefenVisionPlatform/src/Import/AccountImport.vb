' Defines a CSLA business object for importing general ledger accounts, where each row combines an
' account with its bank details. Each public property wraps a registered field. Its ImportProperty
' attribute maps it to an import column, and bank columns are tagged as belonging to the Secondary
' record. CanWriteProperty locks the account code once it is set, and locks the bank fields unless
' the account type is a bank. Each rule method written here does nothing unless RuleState is
' OnSave or OnFetch. GetAccountType derives AccountType from one segment of the code. The currency
' and bank rules then read cached type and currency details keyed by that value. DataPortal_Fetch
' loads a row by code and falls back to new-object defaults when no row matches.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Import
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Import

    ''' <summary>
    ''' Class representing AccountImport records
    ''' </summary>
    ''' <remarks>
    ''' This object is a flattened-out view of the 
    ''' gl.Account table together with both the 
    ''' gl.BankAccount objects, commonly referred to as the 
    ''' Account/Bank Detail.
    ''' </remarks>
    <Serializable(),
    TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of AccountImport)))>
    Public Class AccountImport
        Inherits ImportBusinessBase(Of AccountImport)
        Implements Core.IAccountRules
        Implements Core.ExtendedProperties.IExtendedProperty

#Region "Business Methods"


#Region " Properties "

        ''' <summary>
        ''' Stored as the integer CurrencyValuationMethodId. CurrencyValuationMethodValid requires
        ''' NotApplicable (0) for a base-currency bank and rejects it for a foreign-currency bank.
        ''' </summary>
        Public Enum CurrencyValuationMethod

            NotApplicable = 0
            Buy = 1
            Sell = 2
            Average = 3

        End Enum

        ''' <summary>
        ''' Account Identity property (IAccount)
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements Core.ExtendedProperties.IExtendedProperty.ParentID
            Get
                ' This also serves as IExtendedProperty.ParentID, so extended properties are keyed
                ' by it. It is read-only here. DataPortal_Create fills it from GetNextId, and
                ' DataPortal_Fetch fills it from the AccountId column.
                Return GetProperty(_IdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Account Code property (IAccount)
        ''' </summary>
        <ImportProperty("Code"),
        StringLength(65), IgnoreForUpdate(), RequiredForNew(), RequiredForUpdate()>
        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                ' SetProperty consults CanWriteProperty, which refuses this write once Code
                ' already holds a non-blank value. Only the first assignment on a new object takes
                ' effect. LoadProperty in DataPortal_Fetch is not subject to that check.
                SetProperty(Of String)(_CodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account Description property (IAccount)
        ''' </summary>
        <ImportProperty("Description"),
        RequiredForNew(), StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account Alternative Code property (IAccount)
        ''' </summary>
        <ImportProperty("AlternativeCode"),
        StringLength(65)>
        Public Property AlternativeCode As String
            Get
                Return GetProperty(_AlternativeCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AlternativeCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account Tax Code property (IAccount)
        ''' </summary>
        <ImportProperty("TaxCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTaxCodeLookUpEdit")>
        Public Property TaxCode As Integer Implements Core.IAccountRules.TaxCode
            Get
                ' TaxCodeDetails compares its cached detail's Id with this value and reloads it
                ' when they differ. Changing the tax code therefore refreshes the detail object
                ' used by the tax code rule on its next read.
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account Active property (IAccount)
        ''' </summary>
        <ImportProperty("IsActive")>
        Public Property Active As Boolean Implements Core.IAccountRules.Active
            Get
                ' DataPortal_Create defaults this to True for new accounts.
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account AllowJournal property (IAccount)
        ''' </summary>
        <ImportProperty("AllowJournal")>
        Public Property AllowJournal As Boolean Implements Core.IAccountRules.AllowJournal
            Get
                ' DataPortal_Create defaults this to True. The other Allow flags default to False.
                Return GetProperty(_AllowJournalProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowJournalProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account AllowPurchases property (IAccount)
        ''' </summary>
        <ImportProperty("AllowPurchases")>
        Public Property AllowPurchases As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowPurchasesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account AllowSales property (IAccount)
        ''' </summary>
        <ImportProperty("AllowSales")>
        Public Property AllowSales As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowSalesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account AllowJobs property (IAccount)
        ''' </summary>
        <ImportProperty("AllowJobs")>
        Public Property AllowJobs As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowJobsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account AllowService property (IAccount)
        ''' </summary>
        <ImportProperty("AllowService")>
        Public Property AllowService As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowServiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account AllowAutoPost property (IAccount)
        ''' </summary>
        <ImportProperty("AllowAutoPosting")>
        Public Property AllowAutoPosting As Boolean Implements Core.IAccountRules.AllowAutoPosting
            Get
                ' New accounts start with this set to False.
                Return GetProperty(_AllowAutoPostingProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowAutoPostingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The root folder for documents associated with the account
        ''' </summary>
        <ImportProperty("DocumentFolder")> _
        <StringLength(255)> _
        Public Property DocumentFolder As String
            Get
                ' The DocumentFolderIsOnNetwork rule is attached to this property in
                ' AddBusinessRules.
                Return GetProperty(_DocumentFolderProperty)
            End Get
            Set(value As String)
                SetProperty(_DocumentFolderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Sort code property
        ''' </summary>
        <ImportProperty("SortCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSortCodeLookUpEdit", "FilterBy", Enumerations.SortCodeFilterType.Account)>
        Public Property SortCode As Integer
            Get
                ' The lookup editor named in the attribute is filtered to account sort codes. The
                ' value reaches the shared sort code rule through the private SortCode1 interface
                ' member.
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' AnalysisCode property
        ''' </summary>
        <ImportProperty("AnalysisCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemAnalysisCodeLookUpEdit", "FilterBy", Enumerations.AnalysisCodeFilterType.AccountsActive)>
        Public Property AnalysisCode As Integer
            Get
                ' The lookup editor is filtered to active account analysis codes. The value
                ' reaches IAccountRules through AnalysisCode1.
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankName property (IBankAccount)
        ''' </summary>
        <ImportProperty("BankName", ImportPropertyAttribute.PropertyParentType.Secondary), StringLength(50)>
        Public Property BankAccountBankName As String
            Get
                ' Like every property tagged Secondary, this belongs to the bank record.
                ' CanWriteProperty refuses writes to it unless AccountTypeDetails reports a bank
                ' type. Its backing field is _BankAccoutBankNameProperty, spelled as it stands.
                Return GetProperty(_BankAccoutBankNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccoutBankNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankBranchName property (IBankAccount)
        ''' </summary>
        <ImportProperty("BranchName", ImportPropertyAttribute.PropertyParentType.Secondary), StringLength(50)>
        Public Property BankAccountBranchName As String
            Get
                Return GetProperty(_BankAccountBranchNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountBranchNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankBranchNumber property (IBankAccount)
        ''' </summary>
        <ImportProperty("BankBranchNumber", ImportPropertyAttribute.PropertyParentType.Secondary), StringLength(25)>
        Public Property BankAccountBankBranchNumber As String
            Get
                Return GetProperty(_BankAccountBankBranchNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountBankBranchNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankAccountName property (IBankAccount)
        ''' </summary>
        <ImportProperty("AccountName", ImportPropertyAttribute.PropertyParentType.Secondary), StringLength(50)>
        Public Property BankAccountAccountName As String
            Get
                Return GetProperty(_BankAccountAccountNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountAccountNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankAccountNumber property (IBankAccount)
        ''' </summary>
        <ImportProperty("AccountNumber", ImportPropertyAttribute.PropertyParentType.Secondary)>
        <StringLength(50)>
        <RegularExpression(RegExPatterns.AccountNumber)>
        Public Property BankAccountAccountNumber As String
            Get
                ' Besides the length limit, the attribute requires the value to match
                ' RegExPatterns.AccountNumber.
                Return GetProperty(_BankAccountAccountNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountAccountNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankAccountBankShortCode property (IBankAccount)
        ''' </summary>
        <ImportProperty("BankShortCode", ImportPropertyAttribute.PropertyParentType.Secondary), StringLength(25)>
        Public Property BankAccountBankShortCode As String
            Get
                Return GetProperty(_BankAccountBankShortCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountBankShortCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankAccountBankIBAN property (IBankAccount)
        ''' </summary>
        <ImportProperty("IBAN", ImportPropertyAttribute.PropertyParentType.Secondary), StringLength(34)>
        Public Property BankAccountIBAN As String
            Get
                Return GetProperty(_BankAccountIBANProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountIBANProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Account BankAccountBankSWIFT property (IBankAccount)
        ''' </summary>
        <ImportProperty("SWIFT", ImportPropertyAttribute.PropertyParentType.Secondary), StringLength(11)>
        Public Property BankAccountSWIFT As String
            Get
                Return GetProperty(_BankAccountSWIFTProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountSWIFTProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankAccountCurrencyCode property (IBankAccount)
        ''' </summary>
        <ImportProperty("CurrencyId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCurrencyLookUpEdit", ImportPropertyAttribute.PropertyParentType.Secondary)>
        Public Property BankAccountCurrencyCode As Integer
            Get
                ' This is the key CurrencyDetails uses to read the cache. A dependency registered
                ' in AddBusinessRules re-runs the valuation-method rule whenever this changes.
                Return GetProperty(_BankAccountCurrencyCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_BankAccountCurrencyCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankAccountForeignCurrencyValuation property (IBankAccount)
        ''' </summary>
        <ImportProperty("CurrencyValuationMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(CurrencyValuationMethod), ImportPropertyAttribute.PropertyParentType.Secondary), RequiredForNew()>
        Public Property BankAccountForeignCurrencyValuation As CurrencyValuationMethod
            Get
                ' Required for new records. Valid values depend on the currency: NotApplicable for
                ' a base currency, any other member for a foreign one.
                Return GetProperty(_BankAccountForeignCurrencyValuationProperty)
            End Get
            Set(ByVal value As CurrencyValuationMethod)
                SetProperty(_BankAccountForeignCurrencyValuationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account BankAccountBankUserNumber property (IBankAccount)
        ''' </summary>
        <ImportProperty("BankUserNumber", ImportPropertyAttribute.PropertyParentType.Secondary), StringLength(6)>
        Public Property BankAccountBankUserNumber As String
            Get
                ' At most six characters. BankUserNumberIsValid also rejects any character outside
                ' 0 to 9.
                Return GetProperty(_BankAccountBankUserNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountBankUserNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account ExtendedProperties
        ''' </summary>
        ''' <remarks>ExtendedProperty Implementatoion</remarks>
        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements Core.ExtendedProperties.IExtendedProperty.ExtendedProperties
            Get
                ' DataPortal_Create loads this list for parent id 0. DataPortal_Fetch reloads it
                ' with the fetched Id.
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Bank account currency details property
        ''' </summary>
        Private ReadOnly Property CurrencyDetails As CurrencyDetailInfo
            Get
                ' Each read looks up the shared DetailInfoCache by BankAccountCurrencyCode.
                ' Nothing is held on this object, so the result follows the current currency id.
                ' The rules test IsValid before they rely on IsBaseCurrency or Active.
                Return DetailInfoCache.GetCache.GetObject(Of CurrencyDetailInfo)(Me.BankAccountCurrencyCode)
            End Get
        End Property

        ''' <summary>
        ''' Account type details (IAccount) property
        ''' </summary>
        Private ReadOnly Property AccountTypeDetails As AccountTypeDetailInfo
            Get
                ' Looked up by AccountType on every read. Callers check for Nothing before using
                ' it, because the type may not be set yet, as CanWriteProperty allows for.
                Return DetailInfoCache.GetCache.GetObject(Of AccountTypeDetailInfo)(Me.AccountType)
            End Get
        End Property

        ''' <summary>
        ''' Account AccountType property (IAccount)
        ''' </summary>
        Public Property AccountType As Integer
            Get
                ' This property has no ImportProperty attribute. The GetAccountType rule fills it
                ' from the account code during save or fetch checks. The dependencies in
                ' AddBusinessRules re-run the bank and currency rules when it changes.
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AccountTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account Notes property
        ''' </summary>
        <StringLength(32767)>
        <WarnPossibleTruncation()>
        <ImportProperty("Notes")>
        Public Property Notes As String
            Get
                ' Accepts up to 32767 characters, and WarnPossibleTruncation marks it for a
                ' warning about cut-off text.
                Return GetProperty(_notesProperty)
            End Get
            Set(value As String)
                SetProperty(_notesProperty, value)
            End Set
        End Property

#End Region

#Region "Public Override Sub"

        ''' <summary>
        ''' Adds two restrictions before deferring to the base check. The account code can only be
        ''' written while it is blank. The eleven bank properties are read-only when the account
        ''' type is unknown or is not a bank. For example, with a non-bank account type, a write to
        ''' BankAccountIBAN returns False here. A write to Description falls through to MyBase.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' String.IsNullOrWhiteSpace treats Nothing, empty and spaces-only codes alike, so any
            ' of them still lets the code be assigned.
            If propertyName.Equals(_CodeProperty.Name) Then

                'only allow updates to account code for new accounts
                Return String.IsNullOrWhiteSpace(Me.Code)

            Else

                'disabling account detail fields based on account type info
                'the reason why this code is here is because we encounter a scenario when we try to set the currency property
                'from visualtesting module. We have not set the account properly. so we get a null reference exceptioin here
                If AccountTypeDetails Is Nothing OrElse
                    (AccountTypeDetails IsNot Nothing AndAlso Not AccountTypeDetails.IsBank) Then

                    ' These are all the bank properties, compared by registered name. A True
                    ' result here blocks the write regardless of what the base class would allow.
                    If propertyName.Equals(_BankAccountAccountNameProperty.Name) OrElse
                        propertyName.Equals(_BankAccountAccountNumberProperty.Name) OrElse
                        propertyName.Equals(_BankAccountBankBranchNumberProperty.Name) OrElse
                        propertyName.Equals(_BankAccountBankShortCodeProperty.Name) OrElse
                        propertyName.Equals(_BankAccountBankUserNumberProperty.Name) OrElse
                        propertyName.Equals(_BankAccountBranchNameProperty.Name) OrElse
                        propertyName.Equals(_BankAccountIBANProperty.Name) OrElse
                        propertyName.Equals(_BankAccountSWIFTProperty.Name) OrElse
                        propertyName.Equals(_BankAccoutBankNameProperty.Name) OrElse
                        propertyName.Equals(_BankAccountCurrencyCodeProperty.Name) OrElse
                        propertyName.Equals(_BankAccountForeignCurrencyValuationProperty.Name) OrElse
                        propertyName.Equals(_BankAccountForeignCurrencyValuationProperty.Name) Then

                        Return False

                    End If

                End If

                ' Code never reaches this call. Bank fields reach it only when the type is a bank,
                ' and all other properties always do.
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region "Shared Authorization"

#End Region

#Region "Data Access Methods"

#End Region

#Region "Validation"

        ''' <summary>
        ''' Registers rules with priorities 5 and 10, so rules on the same property are ordered with
        ''' the lower number first. The dependent-property links make changes to AccountType and to
        ''' the currency re-run the rules that read AccountTypeDetails and CurrencyDetails.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Two rules hang off Code: first the mask and duplicate check, then GetAccountType,
            ' which sets AccountType as a side effect rather than validating.
            ValidationRules.AddRule(Of AccountImport)(AddressOf ValidateAccountCode, _CodeProperty, 5)
            ValidationRules.AddRule(Of AccountImport)(AddressOf GetAccountType, _CodeProperty, 5)
            ' These shared rules are typed on IAccountRules. They reach Id, SortCode,
            ' TaxCodeDetails and the other members through the private interface implementations
            ' near the end of the class.
            ValidationRules.AddRule(Of Core.IAccountRules)(AddressOf CommonRules.ValidGeneralLedgerSortCode, _SortCodeProperty, 5)
            ValidationRules.AddRule(Of Core.IAccountRules)(AddressOf CommonRules.ValidTaxCode, _TaxCodeProperty, 5)
            ValidationRules.AddRule(Of AccountImport)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.DocumentFolderIsOnNetwork, _DocumentFolderProperty, 5)
            ' The IBAN and SWIFT rules are added without a target type argument, unlike the rules
            ' around them.
            ValidationRules.AddRule(AddressOf Calvefen.Vision.Platform.Validation.CountryRules.ValidIBAN, _BankAccountIBANProperty, 10)
            ValidationRules.AddRule(AddressOf Calvefen.Vision.Platform.Validation.CountryRules.ValidSWIFT, _BankAccountSWIFTProperty, 10)
            ValidationRules.AddRule(Of AccountImport)(AddressOf CommonRules.CheckBSB, _BankAccountBankBranchNumberProperty, 10)
            ValidationRules.AddRule(Of AccountImport)(AddressOf CurrencyIsValid, _BankAccountCurrencyCodeProperty, 10)
            ValidationRules.AddRule(Of AccountImport)(AddressOf BankNameValidation, _BankAccoutBankNameProperty, 10)
            ValidationRules.AddRule(Of AccountImport)(AddressOf ShortCodeValidation, _BankAccountBankShortCodeProperty, 10)
            ValidationRules.AddRule(Of AccountImport)(AddressOf BankUserNumberValidation, _BankAccountBankUserNumberProperty, 10)
            ' The bank user number carries two rules. BankUserNumberValidation warns when the
            ' number is blank, and BankUserNumberIsValid errors on non-digit characters.
            ValidationRules.AddRule(Of AccountImport)(AddressOf BankUserNumberIsValid, _BankAccountBankUserNumberProperty, 10)

            ' AccountType is written inside a rule, not by the user. These links make a change to
            ' it re-check the currency, bank name, short code and user number rules, which all
            ' branch on AccountTypeDetails.
            ValidationRules.AddDependentProperty(_AccountTypeProperty, _BankAccountCurrencyCodeProperty)
            ValidationRules.AddDependentProperty(_AccountTypeProperty, _BankAccoutBankNameProperty)
            ValidationRules.AddDependentProperty(_AccountTypeProperty, _BankAccountBankShortCodeProperty)
            ValidationRules.AddDependentProperty(_AccountTypeProperty, _BankAccountBankUserNumberProperty)

            ValidationRules.AddRule(Of AccountImport)(AddressOf CurrencyValuationMethodValid, _BankAccountForeignCurrencyValuationProperty, 10)
            ' Changing the currency re-checks the valuation method, because the base or foreign
            ' status of the currency decides which method is allowed.
            ValidationRules.AddDependentProperty(_BankAccountCurrencyCodeProperty, _BankAccountForeignCurrencyValuationProperty)

        End Sub

        ''' <summary>
        ''' Fails with a message when the code does not fit the general ledger segment mask, or when
        ''' a new account's code is already used. In any rule state other than OnSave or OnFetch it
        ''' passes without running these checks or their database queries.
        ''' </summary>
        Private Shared Function ValidateAccountCode(ByVal target As AccountImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            'If we are running on the server 
            'or for a batch process bypass this check
            If target.RuleState <> ValidationRuleState.OnSave AndAlso
                target.RuleState <> ValidationRuleState.OnFetch Then

                Return True

            End If

            ' The segment separator, full mask and segment list all come from AccountImportBase.
            ' The same values drive both the mask check and the duplicate search.
            Dim segmentSeparator As String = AccountImportBase.GetSegmentSeparator()
            Dim fullAccountMask As String = AccountImportBase.GetFullAccountCodeMask()
            Dim segmentList As List(Of AccountImportBase.GLSegment) = AccountImportBase.GetSegmentList()

            Dim codeIsValid As Boolean
            codeIsValid = AccountImportBase.AccountCodeIsValid(fullAccountMask, target.Code, segmentList, segmentSeparator)
            If Not codeIsValid Then

                e.Description = "Account code is invalid - it must match your GL segment definitions"
                Return False

            End If

            ' Only new records are checked for duplicates. A fetched account would otherwise find
            ' its own row.
            If target.IsNew Then

                If Not CheckForDuplicateCode(target.Code, segmentList, segmentSeparator) Then

                    e.Description = "Account code entered already exists"
                    Return False

                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns True when no account in gl.Account matches the code's segment ids. It cuts the
        ''' code into segments by each mask length plus the separator, resolves each segment to a
        ''' SegmentId, and builds a WHERE clause. For example, with masks "999" and "9999" and
        ''' separator "-", code "100-2000" gives "100" from position 0. The next start is 0+3+1=4,
        ''' giving "2000". The filter becomes SEGMENT1 = id of 100 AND SEGMENT2 = id of 2000.
        ''' </summary>
        Private Shared Function CheckForDuplicateCode( _
           ByVal codeEntered As String, _
            ByVal segmentList As List(Of AccountImportBase.GLSegment), _
                ByVal segmentSeparator As String) As Boolean

            Dim aStartPosition As Integer = 0
            Dim aSegmentCode As Integer = 0
            Dim aSegmentElement As String
            Dim aWhereElement As String = ""

            For i As Integer = 0 To segmentList.Count - 1

                ' A segment with an empty mask is skipped and does not move the start position.
                ' Only defined segments consume characters of the code.
                If segmentList(i).SegmentMask <> String.Empty Then

                    aSegmentElement = codeEntered.Substring(aStartPosition, segmentList(i).SegmentMask.Length)

                    'get the dataid for the segment
                    If segmentList(i).IsRequired OrElse aSegmentElement <> segmentList(i).PaddedSegmentMask Then

                        ' The lookup matches the segment text within level i+1, so the same text
                        ' in two levels resolves to different ids. The segment text is passed as
                        ' the @SegmentCode parameter.
                        aSegmentCode = ScalarCommand.Execute(Of Integer)( _
                            String.Format("SELECT {5} FROM {1} WHERE {0} = @SegmentCode AND {2} = {4}", _
                            "SegmentCode", "[gl].[Segment]", "SegmentLevelId", aSegmentElement, (i + 1), _
                            "SegmentId"), "@SegmentCode", aSegmentElement)

                        'create the where clause for the account code
                        aWhereElement &= String.Format(" {2} SEGMENT{0} = {1} ", (i + 1), aSegmentCode, IIf(aWhereElement <> "", " AND ", " WHERE "))

                    End If

                    aStartPosition = aStartPosition + (segmentList(i).SegmentMask.Length) + segmentSeparator.Length

                End If

            Next

            ' The first AccountId from the filtered query is compared with 0, and a zero result is
            ' read as no existing account.
            Dim foundMatch As Integer = ScalarCommand.Execute(Of Integer)( _
                String.Format("SELECT {0} FROM {1} {2} ", "AccountId", "[gl].[Account]", aWhereElement))

            Return (foundMatch = 0)

        End Function

        ''' <summary>
        ''' Derives AccountType from the segment of the code at level Segment1SortOrder, then always
        ''' passes. The first query finds that segment's start: the mask lengths of earlier levels
        ''' plus one separator per earlier level. The second gives its length from Segment1Mask. For
        ''' example, levels with masks "99" and "999", separator "-", Segment1SortOrder 2 and
        ''' Segment1Mask "999" give start 2+1*(2-1)=3 and length 3. Code "10-200" then yields "200".
        ''' </summary>
        Private Shared Function GetAccountType(ByVal target As AccountImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnSave AndAlso
                target.RuleState <> ValidationRuleState.OnFetch Then

                Return True

            End If

            ' The AccountType assignment below is made while property checks are bypassed, so
            ' setting a value from inside a rule skips the normal property checks.
            Using target.BypassPropertyChecks

                Dim segmentStartSQL As String = _
                    String.Format("SELECT (SELECT SUM(LEN({0})) " & vbNewLine & _
                            "                                                                                    FROM {1}" & vbNewLine & _
                            "                                                                                   WHERE {2} < (SELECT {3} " & vbNewLine & _
                            "                                                                                                                                          FROM {4})) + " & vbNewLine & _
                            "                                                                                 (SELECT LEN({5}) * ({6}- 1)  " & vbNewLine & _
                            "                                                                                    FROM {7})", _
                        "SegmentMask", "[gl].[SegmentLevel]", "SortOrder", "Segment1SortOrder", "[gl].[AccountSettings]", _
                            "SegmentSeparator", "Segment1SortOrder", "[gl].[AccountSettings]")

                Dim segmentStartLength As Integer = ScalarCommand.Execute(Of Integer)(segmentStartSQL)

                Dim segmentLengthSQL As String = _
                    String.Format("SELECT LEN({0}) " & vbNewLine & _
                           "                                                                          FROM {1}", _
                        "Segment1Mask", "[gl].[AccountSettings]")

                Dim segmentLength As Integer = ScalarCommand.Execute(Of Integer)(segmentLengthSQL)

                Dim segmentCode As String = ""

                ' A code too short to hold the whole segment leaves segmentCode empty, and the type
                ' lookup then runs with an empty segment code.
                If target.Code.Length >= segmentStartLength + segmentLength Then

                    segmentCode = target.Code.Substring(segmentStartLength, segmentLength)

                End If

                Dim accountTypeIdSQL As String = _
                    String.Format("SELECT ISNULL({0},0)" & vbNewLine & _
                            "                                FROM {1}" & vbNewLine & _
                            "                               WHERE {2} = @SegmentCode", _
                                "AccountTypeId", "[gl].[Segment]", "SegmentCode")

                ' ISNULL turns a segment with no account type into 0. The dependent-property links
                ' then re-run the bank and currency rules for the new value.
                target.AccountType = ScalarCommand.Execute(Of Integer)(accountTypeIdSQL, "@SegmentCode", segmentCode)

            End Using

            Return True
        End Function

        ''' <summary>
        ''' Applies only when the currency is valid. A base currency must use NotApplicable, and a
        ''' foreign currency must use Buy, Sell or Average. For example, a foreign currency with
        ''' NotApplicable fails. An invalid or unknown currency passes here and is left to
        ''' CurrencyIsValid.
        ''' </summary>
        Private Shared Function CurrencyValuationMethodValid( _
            ByVal target As AccountImport, _
                ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnSave AndAlso
                target.RuleState <> ValidationRuleState.OnFetch Then

                Return True

            End If

            If target.CurrencyDetails.IsValid AndAlso _
                target.CurrencyDetails.IsBaseCurrency AndAlso _
                target.BankAccountForeignCurrencyValuation <> CurrencyValuationMethod.NotApplicable Then

                e.Description = "Base currency can only have a valuation method of not applicable"
                Return False

            ElseIf target.CurrencyDetails.IsValid AndAlso _
                Not target.CurrencyDetails.IsBaseCurrency AndAlso _
                target.BankAccountForeignCurrencyValuation = CurrencyValuationMethod.NotApplicable Then

                e.Description = "Foreign currency cannot have a valuation method of not applicable"
                Return False

            End If

            Return True
        End Function

        ''' <summary>
        ''' For a valid currency, this checks in order: the currency is active, the account type is
        ''' active, and base currency pairs only with a base account type, and foreign with a
        ''' non-base one. An invalid currency is an error only when the account type is a bank.
        ''' Non-bank accounts without a currency pass.
        ''' </summary>
        Private Shared Function CurrencyIsValid(ByVal target As AccountImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnSave AndAlso
                target.RuleState <> ValidationRuleState.OnFetch Then

                Return True

            End If

            If target.CurrencyDetails.IsValid Then


                If Not target.CurrencyDetails.Active Then

                    e.Description = "Currency is not active"
                    Return False

                End If

                ' With no account type details, only the currency's active flag is checked.
                If target.AccountTypeDetails Is Nothing Then Return True

                If Not target.AccountTypeDetails.IsActive Then

                    e.Description = "Account Type is not active"
                    Return False

                End If

                ' Base currency on a non-base type fails here. The next check covers the opposite
                ' pairing, so both directions of a mismatch are rejected.
                If target.CurrencyDetails.IsBaseCurrency AndAlso _
                    Not target.AccountTypeDetails.IsBase Then

                    e.Description = "Base currency cannot be used for a foreign bank"
                    Return False

                End If

                If Not target.CurrencyDetails.IsBaseCurrency AndAlso _
                    target.AccountTypeDetails.IsBase Then

                    e.Description = "Foreign currency cannot be used for a local bank"
                    Return False

                End If

            Else

                ' AccountTypeDetails can be Nothing here too. It is tested before IsBank is read.
                If target.AccountTypeDetails IsNot Nothing AndAlso _
                    target.AccountTypeDetails.IsBank Then

                    e.Description = "This is not a valid currency"
                    Return False

                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' An empty or missing number passes. Otherwise every character must be an ASCII digit, so
        ''' "123456" passes and "12A456" fails. Whether a number is required is handled by
        ''' BankUserNumberValidation.
        ''' </summary>
        Private Shared Function BankUserNumberIsValid(ByVal target As AccountImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnSave AndAlso
                target.RuleState <> ValidationRuleState.OnFetch Then

                Return True

            End If

            If Not String.IsNullOrEmpty(target.BankAccountBankUserNumber) AndAlso Not _
                target.BankAccountBankUserNumber.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then

                e.Description = "The field only accepts digits 0-9"
                Return False

            End If

            Return True
        End Function

        ''' <summary>
        ''' Only bank accounts in a database whose country is CountryInfo.AUS, with a base account
        ''' type and a valid base currency, are checked. For these, a missing short code gives a
        ''' warning and any length other than 3 gives an error. For example, "12" fails, "123"
        ''' passes, and an empty value only warns.
        ''' </summary>
        Private Shared Function ShortCodeValidation(ByVal target As AccountImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnSave AndAlso
                target.RuleState <> ValidationRuleState.OnFetch Then

                Return True

            End If

            If target.AccountTypeDetails Is Nothing OrElse Not target.AccountTypeDetails.IsBank Then
                Return True
            End If

            'validation required only for Australian controls
            If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code Then

                If target.AccountTypeDetails.IsValid AndAlso target.AccountTypeDetails.IsBase AndAlso
                target.CurrencyDetails.IsValid AndAlso target.CurrencyDetails.IsBaseCurrency Then

                    If String.IsNullOrEmpty(target.BankAccountBankShortCode) Then

                        ' Returning False with Warning severity records a warning for the property
                        ' instead of an error.
                        e.Severity = Csla.Validation.RuleSeverity.Warning
                        e.Description = "Without bank short code any bank transfers may fail"
                        Return False

                    ElseIf target.BankAccountBankShortCode.Length <> 3 Then

                        e.Description = "The field only accepts three characters"
                        Return False

                    End If

                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Uses the same bank, Australian-country, base-type and base-currency conditions as the
        ''' short-code rule. Here a missing bank name is only a warning, and there is no format
        ''' check.
        ''' </summary>
        Private Shared Function BankNameValidation(ByVal target As AccountImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnSave AndAlso
                target.RuleState <> ValidationRuleState.OnFetch Then

                Return True

            End If

            If target.AccountTypeDetails Is Nothing OrElse Not target.AccountTypeDetails.IsBank Then
                Return True
            End If

            'validation required only for Australian controls
            If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code AndAlso target.AccountTypeDetails.IsValid AndAlso target.AccountTypeDetails.IsBase AndAlso
               target.CurrencyDetails.IsValid AndAlso target.CurrencyDetails.IsBaseCurrency AndAlso String.IsNullOrEmpty(target.BankAccountBankName) Then

                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Without bank name any bank transfers may fail"
                Return False

            End If

            Return True
        End Function

        ''' <summary>
        ''' Warns under the same conditions as the bank name rule when the user number is empty.
        ''' When a value is present, its digits are checked separately by BankUserNumberIsValid.
        ''' </summary>
        Private Shared Function BankUserNumberValidation(ByVal target As AccountImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnSave AndAlso
                target.RuleState <> ValidationRuleState.OnFetch Then

                Return True

            End If

            If target.AccountTypeDetails Is Nothing OrElse Not target.AccountTypeDetails.IsBank Then
                Return True
            End If

            'validation required only for Australian controls
            If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code AndAlso target.AccountTypeDetails.IsValid AndAlso target.AccountTypeDetails.IsBase AndAlso
               target.CurrencyDetails.IsValid AndAlso target.CurrencyDetails.IsBaseCurrency AndAlso String.IsNullOrEmpty(target.BankAccountBankUserNumber) Then

                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Without bank user number any bank transfers may fail"
                Return False

            End If

            Return True
        End Function
#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Fetches a AccountImport object.
        ''' </summary>
        ''' <returns>A AccountImport object.</returns>
        Public Shared Function GetAccount( _
            ByVal code As String) As AccountImport


            ' Fetches by account code through the data portal. When no row has that code, the
            ' fetch branch fills in new-object defaults instead, so a caller gets an object either
            ' way.
            Return DataPortal.Fetch(Of AccountImport)( _
                New SingleCriteria(Of AccountImport, String)(code))

        End Function

        Public Sub New()

            ' Must have parameterless constructor

        End Sub

#Region "Data Access"
        ''' <summary>
        ''' Sets default values for a new AccountImport
        ''' </summary>
        ''' <remarks>the account object then has to be saved to persist the individual elements</remarks>
        Protected Overrides Sub DataPortal_Create()

            'get the sequence from the table
            LoadProperty(_IdProperty, GetNextId)

            'set default new object properties
            LoadProperty(_ActiveProperty, True)
            ' These defaults are loaded with LoadProperty, so they skip CanWriteProperty and do
            ' not trigger rules.
            LoadProperty(_AllowAutoPostingProperty, False)
            LoadProperty(_AllowJournalProperty, True)
            LoadProperty(_AllowSalesProperty, False)
            LoadProperty(_AllowSalesProperty, False)
            LoadProperty(_AllowJobsProperty, False)
            LoadProperty(_AllowServiceProperty, False)

            'initialize extended property list
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Account", 0))

            ' The base create runs after the defaults above are loaded.
            MyBase.DataPortal_Create()

            ' MarkNew sets IsNew, which makes ValidateAccountCode run its duplicate check for this
            ' object.
            MarkNew()

        End Sub

        ''' <summary>
        ''' Loads a AccountImport object from the database, based on given criteria.
        ''' </summary>
        ''' <param name="criteria">The Entity ID.</param>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of AccountImport, String))

            ' Opens the company connection of Platform type, and the nested Using blocks dispose
            ' the reader, command and connection in turn.
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' Reads the expanded account view, which supplies the account columns together
                    ' with the bank columns and the IsBank flag read below. The code is bound as
                    ' the @Code parameter.
                    cmd.CommandText = _
                        String.Format("SELECT * FROM {0} WHERE {1} = @Code", _
                            "[gl].[AccountExpanded]", "AccountCode")
                    cmd.Parameters.AddWithValue("@Code", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' With no matching row, the object gets a new Id and defaults but Code
                        ' stays unset, so CanWriteProperty still allows the code to be assigned.
                        ' CheckRules then validates the blank record.
                        If Not dr.Read Then

                            DataPortal_Create()

                            CheckRules()

                        Else


                            With dr

                                LoadProperty(_IdProperty, .GetInteger("AccountId"))
                                ' Code is taken from the criteria, not from a row column.
                                LoadProperty(_CodeProperty, criteria.Value)
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_AlternativeCodeProperty, .GetString("AlternativeCode"))
                                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_AllowJournalProperty, .GetBoolean("AllowJournal"))
                                LoadProperty(_AllowAutoPostingProperty, .GetBoolean("AllowAutoPosting"))
                                LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                                LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                                LoadProperty(_AllowPurchasesProperty, .GetInteger("AllowPurchases"))
                                LoadProperty(_AllowSalesProperty, .GetInteger("AllowSales"))
                                LoadProperty(_AllowJobsProperty, .GetInteger("AllowJobs"))
                                LoadProperty(_AllowServiceProperty, .GetInteger("AllowService"))
                                LoadProperty(_notesProperty, .GetString("Notes"))

                                ' Bank columns are loaded only for bank accounts. Non-bank
                                ' accounts keep the bank properties at their defaults.
                                Dim isBank As Boolean = .GetBoolean("IsBank")

                                If isBank Then

                                    LoadProperty(_BankAccountBranchNameProperty, .GetString("BranchName"))
                                    LoadProperty(_BankAccountBankBranchNumberProperty, .GetString("BankBranchNumber"))
                                    LoadProperty(_BankAccountAccountNumberProperty, .GetString("AccountNumber"))
                                    LoadProperty(_BankAccountAccountNameProperty, .GetString("AccountName"))
                                    LoadProperty(_BankAccountBankShortCodeProperty, .GetString("BankShortCode"))
                                    LoadProperty(_BankAccoutBankNameProperty, .GetString("BankName"))
                                    LoadProperty(_BankAccountIBANProperty, .GetString("IBAN"))
                                    LoadProperty(_BankAccountSWIFTProperty, .GetString("SWIFT"))
                                    LoadProperty(_BankAccountCurrencyCodeProperty, .GetInteger("CurrencyId"))
                                    LoadProperty(_BankAccountForeignCurrencyValuationProperty, .GetInteger("CurrencyValuationMethodId"))
                                    ' The bank user number is the last of the bank fields loaded
                                    ' inside the IsBank branch.
                                    LoadProperty(_BankAccountBankUserNumberProperty, .GetString("BankUserNumber"))

                                End If

                                'retrieve extended properties
                                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Account", Id))

                            End With


                        End If

                    End Using

                End Using

            End Using

        End Sub


#End Region

#End Region

#Region "IAccountRules"


        ''' <summary>
        ''' These private members implement IAccountRules by forwarding to the public properties.
        ''' Shared rules registered through the interface read the same values the import sets.
        ''' </summary>
        Private ReadOnly Property Id1 As Integer Implements Core.IAccountRules.Id
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property SortCode1 As Integer Implements Core.IAccountRules.SortCode
            Get
                Return Me.SortCode
            End Get
        End Property

        ''' <summary>
        ''' Caches the tax code detail in a registered field. It reloads the detail when none is
        ''' loaded yet or when the cached Id no longer equals TaxCode. For example, after TaxCode
        ''' changes from 3 to 5, the next read loads the detail for 5.
        ''' </summary>
        Private ReadOnly Property TaxCodeDetails As TaxCodeDetailInfo Implements Core.IAccountRules.TaxCodeDetails
            Get
                If Not FieldManager.FieldExists(_TaxCodeDetails) OrElse _
                    ReadProperty(_TaxCodeDetails).Id <> TaxCode Then

                    LoadProperty(_TaxCodeDetails, TaxCodeDetailInfo.GetObject(TaxCode))

                End If
                Return GetProperty(_TaxCodeDetails)
            End Get
        End Property

        Private ReadOnly Property AnalysisCode1 As Integer Implements Core.IAccountRules.AnalysisCode
            Get
                Return Me.AnalysisCode
            End Get
        End Property

#End Region

#Region "IBankAccountRules"

        ''' <summary>
        ''' Account BankBranchNumber property (IBankAccount)
        ''' </summary>
        Public ReadOnly Property BankBranchNumber As String Implements Core.IAccountRules.BankBranchNumber
            Get
                ' Satisfies IAccountRules.BankBranchNumber with the bank branch number. This is
                ' the property the CheckBSB rule is attached to.
                Return BankAccountBankBranchNumber
            End Get
        End Property

#End Region

#Region "Fields"

        ''' <summary>
        ''' Each registered PropertyInfo backs one property. Its Name is what CanWriteProperty
        ''' compares against, and it is the key used by AddBusinessRules and by LoadProperty in the
        ''' data access code.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c As AccountImport) c.Id)

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.Code)

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.Description)

        Private Shared ReadOnly _AlternativeCodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.AlternativeCode)

        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c As AccountImport) c.TaxCode)

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c As AccountImport) c.Active)

        Private Shared ReadOnly _AllowJournalProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c As AccountImport) c.AllowJournal)

        Private Shared ReadOnly _AllowAutoPostingProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c As AccountImport) c.AllowAutoPosting)

        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.DocumentFolder)

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c As AccountImport) c.SortCode)

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c As AccountImport) c.AnalysisCode)

        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c As AccountImport) c.AllowPurchases)

        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c As AccountImport) c.AllowSales)

        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c As AccountImport) c.AllowJobs)

        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c As AccountImport) c.AllowService)

        Private Shared ReadOnly _BankAccoutBankNameProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.BankAccountBankName)

        Private Shared ReadOnly _BankAccountBranchNameProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.BankAccountBranchName)

        Private Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.BankAccountBankBranchNumber)

        Private Shared ReadOnly _BankAccountAccountNameProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.BankAccountAccountName)

        Private Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.BankAccountAccountNumber)

        Private Shared ReadOnly _BankAccountBankShortCodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.BankAccountBankShortCode)

        Private Shared ReadOnly _BankAccountIBANProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.BankAccountIBAN)

        Private Shared ReadOnly _BankAccountSWIFTProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.BankAccountSWIFT)

        Private Shared ReadOnly _BankAccountCurrencyCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c As AccountImport) c.BankAccountCurrencyCode)

        Private Shared ReadOnly _BankAccountForeignCurrencyValuationProperty As PropertyInfo(Of CurrencyValuationMethod) = _
            RegisterProperty(Of CurrencyValuationMethod)(Function(c As AccountImport) c.BankAccountForeignCurrencyValuation)

        Private Shared ReadOnly _BankAccountBankUserNumberProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.BankAccountBankUserNumber)

        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = _
            RegisterProperty(Of ExtendedPropertyList)(Function(c As AccountImport) c.ExtendedProperties)

        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c As AccountImport) c.AccountType)

        Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c As AccountImport) c.Notes)

        ''' <summary>
        ''' Holds the cached TaxCodeDetailInfo. It is filled only by the TaxCodeDetails getter and
        ''' is not read from the database row.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeDetails As PropertyInfo(Of TaxCodeDetailInfo) = _
            RegisterProperty(Of TaxCodeDetailInfo)(Function(c As AccountImport) c.TaxCodeDetails)

#End Region

#End Region

    End Class

End Namespace
