Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Common

#Region " Code Gen: SqlServer - Vision - Company.xml "

    ''' <summary>
    ''' Company (editable root object).
    ''' </summary>
    <Serializable()> _
    Public Class Company
        Inherits CalvefenBusinessBase(Of Company)
        Implements ILockableObject

#Region " Business Methods "

        'Company Details
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id of the Company contact details.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Id has no setter. Its value enters only through LoadProperty in the fetch, and
                ' the ILockableObject Id further down returns the same value.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' CompanyName is the only property here marked Required. The StringLength figures on it
        ''' and the other text properties give their maximum lengths.
        ''' </summary>
        Private Shared ReadOnly _CompanyNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CompanyName)
        ''' <summary>
        ''' Gets or sets the Company Name value.
        ''' </summary>
        <Required(),
          StringLength(100)> _
        Public Property CompanyName() As String
            Get
                Return GetProperty(_CompanyNameProperty)
            End Get
            Set(value As String)
                SetProperty(_CompanyNameProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingName)
        ''' <summary>
        ''' Gets or sets the Trading As value.
        ''' </summary>
        <StringLength(100)> _
        Public Property TradingName() As String
            Get
                Return GetProperty(_TradingNameProperty)
            End Get
            Set(value As String)
                SetProperty(_TradingNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Two rules are attached to CompanyNumber. CheckTaxNumber validates it through
        ''' CountryRules.ValidTaxFileNumber, and CopyCompanyNumberToTaxNumber copies an edited value
        ''' into TaxNumber outside the MLS and SGP database countries.
        ''' </summary>
        Private Shared ReadOnly _CompanyNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CompanyNumber)
        ''' <summary>
        ''' Gets or sets the Company Number value.
        ''' </summary>
        <StringLength(30)>
        Public Property CompanyNumber As String
            Get
                Return GetProperty(_CompanyNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_CompanyNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CanWriteProperty lets this be written only when the database country is AUS, and
        ''' CheckBranchNumber validates it only there. The three-character limit matches the three
        ''' digits that rule demands.
        ''' </summary>
        Private Shared ReadOnly _CompanyBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CompanyBranchNumber)
        ''' <summary>
        ''' Gets or sets the Company Branch Number value.
        ''' </summary>
        <StringLength(3)>
        Public Property CompanyBranchNumber As String
            Get
                Return GetProperty(_CompanyBranchNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_CompanyBranchNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Telephone1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone1)
        ''' <summary>
        ''' The telephone and fax numbers carry only a length limit, with no pattern check.
        ''' </summary>
        <StringLength(25)>
        Public Property Telephone1 As String
            Get
                Return GetProperty(_Telephone1Property)
            End Get
            Set(value As String)
                SetProperty(_Telephone1Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Telephone2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone2)
        <StringLength(25)>
        Public Property Telephone2 As String
            Get
                Return GetProperty(_Telephone2Property)
            End Get
            Set(value As String)
                SetProperty(_Telephone2Property, value)
            End Set
        End Property

        Private Shared ReadOnly _FaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FaxNumber)
        ''' <summary>
        ''' Gets or sets the Fax Number value.
        ''' </summary>
        <StringLength(25)> _
        Public Property FaxNumber() As String
            Get
                Return GetProperty(_FaxNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_FaxNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' EmailAddress uses the same RegExPatterns.Email pattern as the FromAddress, ReplyTo and
        ''' BCC mail settings below.
        ''' </summary>
        Private Shared ReadOnly _EmailAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EmailAddress)
        ''' <summary>
        ''' Gets or sets the Email Address value.
        ''' </summary>
        <StringLength(100),
        RegularExpression(RegExPatterns.Email)> _
        Public Property EmailAddress() As String
            Get
                Return GetProperty(_EmailAddressProperty)
            End Get
            Set(value As String)
                SetProperty(_EmailAddressProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _WebsiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Website)
        ''' <summary>
        ''' Gets or sets the Website value.
        ''' </summary>
        <StringLength(100)> _
        Public Property Website() As String
            Get
                Return GetProperty(_WebsiteProperty)
            End Get
            Set(value As String)
                SetProperty(_WebsiteProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The company row fills this in the fetch. An address assigned through the setter replaces
        ''' the loaded one.
        ''' </summary>
        Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of CompanyAddress) = RegisterProperty(Of CompanyAddress)(Function(c) c.PhysicalAddress)
        Public Property PhysicalAddress() As CompanyAddress
            Get
                ' If no value was ever loaded into the field, the getter creates an empty
                ' physical-type address with LoadProperty, so the first read returns an address
                ' object and not an unset field.
                If Not (FieldManager.FieldExists(_PhysicalAddressProperty)) Then
                    LoadProperty(_PhysicalAddressProperty, CompanyAddress.CreateObject(AddressType.Physical))
                End If
                Return GetProperty(_PhysicalAddressProperty)
            End Get
            Set(value As CompanyAddress)
                SetProperty(_PhysicalAddressProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PostalAddressProperty As PropertyInfo(Of CompanyAddress) = RegisterProperty(Of CompanyAddress)(Function(c) c.PostalAddress)
        ''' <summary>
        ''' Gets the Postal Address value.
        ''' </summary>
        Public Property PostalAddress() As CompanyAddress
            Get
                ' This uses the same lazy creation as the physical address, with
                ' AddressType.Postal.
                If Not (FieldManager.FieldExists(_PostalAddressProperty)) Then
                    LoadProperty(_PostalAddressProperty, CompanyAddress.CreateObject(AddressType.Postal))
                End If
                Return GetProperty(_PostalAddressProperty)
            End Get
            Set(value As CompanyAddress)
                SetProperty(_PostalAddressProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DeliveryAddressProperty As PropertyInfo(Of CompanyAddress) = RegisterProperty(Of CompanyAddress)(Function(c) c.DeliveryAddress)
        ''' <summary>
        ''' Gets the Delivery Address value.
        ''' </summary>
        Public Property DeliveryAddress() As CompanyAddress
            Get
                ' This uses the same lazy creation as the physical address, with
                ' AddressType.Delivery.
                If Not (FieldManager.FieldExists(_DeliveryAddressProperty)) Then
                    LoadProperty(_DeliveryAddressProperty, CompanyAddress.CreateObject(AddressType.Delivery))
                End If
                Return GetProperty(_DeliveryAddressProperty)
            End Get
            Set(value As CompanyAddress)
                SetProperty(_DeliveryAddressProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This property is registered with RelationshipTypes.Child. The fetch fills it from
        ''' Currency.GetBaseCurrency instead of the company row, and DoInsertUpdate saves child
        ''' objects through FieldManager.UpdateChildren.
        ''' </summary>
        Private Shared ReadOnly _BaseCurrencyProperty As PropertyInfo(Of Currency) = RegisterProperty(Of Currency)(Function(c) c.BaseCurrency, RelationshipTypes.Child)
        Public Property BaseCurrency As Currency
            Get
                Return GetProperty(_BaseCurrencyProperty)
            End Get
            Set(value As Currency)
                SetProperty(_BaseCurrencyProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CopyCompanyNumberToTaxNumber overwrites TaxNumber whenever CompanyNumber is edited,
        ''' except in the MLS and SGP database countries, so a hand-entered tax number only survives
        ''' there or while the company number is unchanged.
        ''' </summary>
        Private Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxNumber)
        ''' <summary>
        ''' Gets the Tax Number value.
        ''' </summary>
        <StringLength(30)> _
        Public Property TaxNumber() As String
            Get
                Return GetProperty(_TaxNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_TaxNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DefaultSkin is read from the defaults view in the fetch, yet it is written back through
        ''' the updateCompany procedure and not through mergeDefault.
        ''' </summary>
        Private Shared ReadOnly _DefaultSkinProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DefaultSkin)
        ''' <summary>
        ''' Gets the Default Skin value.
        ''' </summary>
        <StringLength(255)> _
        Public Property DefaultSkin() As String
            Get
                Return GetProperty(_DefaultSkinProperty)
            End Get
            Set(value As String)
                SetProperty(_DefaultSkinProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CompanyLogo holds raw image bytes. CheckCompanyLogoSize reports large values, and
        ''' DoInsertUpdate sends a Nothing logo as a typed database null.
        ''' </summary>
        Private Shared ReadOnly _CompanyLogoProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.CompanyLogo)
        ''' <summary>
        ''' Gets or sets the Company Logo value.
        ''' </summary>
        Public Property CompanyLogo() As Byte()
            Get
                Return GetProperty(_CompanyLogoProperty)
            End Get
            Set(value As Byte())
                SetProperty(_CompanyLogoProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Like DefaultSkin, this is loaded from the defaults view but saved as an updateCompany
        ''' parameter.
        ''' </summary>
        Private Shared ReadOnly _SpellCheckLanguageProperty As PropertyInfo(Of SpellCheckLanguage) = RegisterProperty(Of SpellCheckLanguage)(Function(c) c.SpellCheckLanguage)
        Public Property SpellCheckLanguage() As SpellCheckLanguage
            Get
                Return GetProperty(_SpellCheckLanguageProperty)
            End Get
            Set(value As SpellCheckLanguage)
                SetProperty(_SpellCheckLanguageProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankBranchNumber)
        ''' <summary>
        ''' BankBranchNumber is also checked by Validation.CommonRules.CheckBSB, registered at
        ''' priority 10.
        ''' </summary>
        <StringLength(25)>
        Public Property BankBranchNumber() As String
            Get
                Return GetProperty(_BankBranchNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_BankBranchNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankName)
        <StringLength(50)>
        Public Property BankName() As String
            Get
                Return GetProperty(_BankNameProperty)
            End Get
            Set(value As String)
                SetProperty(_BankNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' IBAN is limited to 34 characters, and CountryRules.ValidIBAN is registered for it at
        ''' priority -1.
        ''' </summary>
        Private Shared ReadOnly _IBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IBAN)
        <StringLength(34)>
        Public Property IBAN() As String
            Get
                Return GetProperty(_IBANProperty)
            End Get
            Set(value As String)
                SetProperty(_IBANProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SWIFT)
        ''' <summary>
        ''' SWIFT is limited to 11 characters, and CountryRules.ValidSWIFT is registered for it at
        ''' priority -1.
        ''' </summary>
        <StringLength(11)>
        Public Property SWIFT() As String
            Get
                Return GetProperty(_SWIFTProperty)
            End Get
            Set(value As String)
                SetProperty(_SWIFTProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' AccountNumber must match RegExPatterns.AccountNumber as well as stay within 25
        ''' characters.
        ''' </summary>
        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
        <StringLength(25),
         RegularExpression(RegExPatterns.AccountNumber)>
        Public Property AccountNumber() As String
            Get
                Return GetProperty(_AccountNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_AccountNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountName)
        <StringLength(50)>
        Public Property AccountName() As String
            Get
                Return GetProperty(_AccountNameProperty)
            End Get
            Set(value As String)
                SetProperty(_AccountNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' EmailType controls the mail settings. CanWriteProperty locks fields by its value,
        ''' ChangeEmailType resets fields when it changes, and ServerConfigurationRequired uses it
        ''' to decide which fields are mandatory.
        ''' </summary>
        Private Shared ReadOnly _EmailTypeProperty As PropertyInfo(Of EmailType) = RegisterProperty (Of EmailType)(Function(c) c.EmailType)
        Public Property EmailType() As EmailType
            Get
                Return GetProperty(_EmailTypeProperty)
            End Get
            Set(value As EmailType)
                SetProperty(_EmailTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EmailServerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EmailServer)
        ''' <summary>
        ''' Gets or sets the Mail Server value.
        ''' </summary>
        <StringLength(100)>
        Public Property EmailServer() As String
            Get
                Return GetProperty(_EmailServerProperty)
            End Get
            Set(value As String)
                SetProperty(_EmailServerProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ChangeSSLPort and ChangeEmailType normally set the port. The range rejects negative
        ''' values, and the fetch stores 0 when the saved text does not parse.
        ''' </summary>
        Private Shared ReadOnly _EmailServerPortProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EmailServerPort)
        <Range(0, Integer.MaxValue)>
        Public Property EmailServerPort As Integer
            Get
                Return GetProperty(_EmailServerPortProperty)
            End Get
            Set(value As Integer)
                SetProperty(_EmailServerPortProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UserNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserName)
        ''' <summary>
        ''' Gets or sets the Mail Username value.
        ''' </summary>
        <StringLength(100)>
        Public Property UserName() As String
            Get
                Return GetProperty(_UserNameProperty)
            End Get
            Set(value As String)
                SetProperty(_UserNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Password, like UserName, is writable only while LoginRequired is True and no EmailType
        ''' lock applies. ServerLoginConfigurationRequired demands a value only then. It is loaded
        ''' from MailPassword and saved as the MAIL_PASSWORD default.
        ''' </summary>
        Private Shared ReadOnly _PasswordProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Password)
        ''' <summary>
        ''' Gets or sets the Mail Password value.
        ''' </summary>
        <StringLength(100)>
        Public Property [Password]() As String
            Get
                Return GetProperty(_PasswordProperty)
            End Get
            Set(value As String)
                SetProperty(_PasswordProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' AddBusinessRules declares LoginRequired as a dependency of UserName and Password, so
        ''' changing it re-runs their required-value rules.
        ''' </summary>
        Private Shared ReadOnly _LoginRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LoginRequired)
        ''' <summary>
        ''' Gets or sets the Mail Login Required value.
        ''' </summary>
        Public Property LoginRequired() As Boolean
            Get
                Return GetProperty(_LoginRequiredProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_LoginRequiredProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' An edit to UseSSL triggers ChangeSSLPort, which sets EmailServerPort to 587 when SSL is
        ''' on and 25 when it is off.
        ''' </summary>
        Private Shared ReadOnly _UseSSLProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseSSL)
        ''' <summary>
        ''' Gets or sets the Mail SSL value.
        ''' </summary>
        Public Property UseSSL() As Boolean
            Get
                Return GetProperty(_UseSSLProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseSSLProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _FromAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FromAddress)
        ''' <summary>
        ''' Gets or sets the Mail From Address value.
        ''' </summary>
        <StringLength(100),
        RegularExpression(RegExPatterns.Email)>
        Public Property FromAddress() As String
            Get
                Return GetProperty(_FromAddressProperty)
            End Get
            Set(value As String)
                SetProperty(_FromAddressProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ReplyToProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReplyTo)
        ''' <summary>
        ''' Gets or sets the Mail Reply To Address value.
        ''' </summary>
        <StringLength(100),
        RegularExpression(RegExPatterns.Email)>
        Public Property ReplyTo() As String
            Get
                Return GetProperty(_ReplyToProperty)
            End Get
            Set(value As String)
                SetProperty(_ReplyToProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BCCProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BCC)
        ''' <summary>
        ''' Gets or sets the Mail BCC value.
        ''' </summary>
        <StringLength(100),
        RegularExpression(RegExPatterns.Email)>
        Public Property BCC() As String
            Get
                Return GetProperty(_BCCProperty)
            End Get
            Set(value As String)
                SetProperty(_BCCProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ReplyToUserProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReplyToUser)
        ''' <summary>
        ''' Gets or sets the Mail Reply To User value.
        ''' </summary>
        Public Property ReplyToUser() As Boolean
            Get
                Return GetProperty(_ReplyToUserProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ReplyToUserProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A change inside any child object is turned into a general property-changed notification
        ''' on the company, so bound views re-read all of its properties.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            Me.OnUnknownPropertyChanged()
        End Sub

        ''' <summary>
        ''' Write access is decided in a fixed order: first the AUS branch-number check, then the
        ''' EmailType locks, then the LoginRequired gate on UserName and Password, and only then the
        ''' base class. A False from an earlier step ends the check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' The database country comes from UserDefaultManager, so the same company object gets
            ' a read-only branch number in every country except AUS.
            If propertyName.Equals(_CompanyBranchNumberProperty.Name) AndAlso UserDefaultManager.GetManager.CM.DatabaseCountry <> CountryInfo.AUS.Code Then
                Return False
            End If

            ' With Outlook, every mail setting except EmailType itself is read-only: server, port,
            ' user name, password, login flag, SSL flag, from, reply-to, reply-to-user and BCC.
            If EmailType.Equals(Enumerations.EmailType.Outlook) Then
                If propertyName.Equals(_EmailServerProperty.Name) OrElse propertyName.Equals(_EmailServerPortProperty.Name) OrElse
                    propertyName.Equals(_UserNameProperty.Name) OrElse propertyName.Equals(_PasswordProperty.Name) OrElse
                    propertyName.Equals(_LoginRequiredProperty.Name) OrElse propertyName.Equals(_UseSSLProperty.Name) OrElse
                    propertyName.Equals(_FromAddressProperty.Name) OrElse propertyName.Equals(_ReplyToProperty.Name) OrElse
                    propertyName.Equals(_ReplyToUserProperty.Name) OrElse propertyName.Equals(_BCCProperty.Name) Then
                    Return False
                End If
            End If

            ' Exchange locks the same list minus EmailServer, so only the server address stays
            ' editable, and CheckValidExchangeServer then checks its format.
            If EmailType.Equals(Enumerations.EmailType.Exchange) Then
                If propertyName.Equals(_EmailServerPortProperty.Name) OrElse
                    propertyName.Equals(_UserNameProperty.Name) OrElse propertyName.Equals(_PasswordProperty.Name) OrElse
                    propertyName.Equals(_LoginRequiredProperty.Name) OrElse propertyName.Equals(_UseSSLProperty.Name) OrElse
                    propertyName.Equals(_FromAddressProperty.Name) OrElse propertyName.Equals(_ReplyToProperty.Name) OrElse
                    propertyName.Equals(_ReplyToUserProperty.Name) OrElse propertyName.Equals(_BCCProperty.Name) Then
                    Return False
                End If
            End If

            ' Office365 locks only the port, SSL, BCC and LoginRequired, the values
            ' ChangeEmailType fixes for that type. The server, from, reply-to and credentials stay
            ' editable.
            If EmailType.Equals(Enumerations.EmailType.Office365) Then
                If propertyName.Equals(_EmailServerPortProperty.Name) OrElse propertyName.Equals(_UseSSLProperty.Name) OrElse propertyName.Equals(_BCCProperty.Name) OrElse propertyName.Equals(_LoginRequiredProperty.Name) Then
                    Return False
                End If
            End If

            ' For UserName and Password the answer is LoginRequired alone. For example, Office365
            ' with LoginRequired True returns True here, while under Outlook or Exchange the
            ' earlier locks have already returned False.
            If propertyName.Equals(_UserNameProperty.Name) OrElse propertyName.Equals(_PasswordProperty.Name) Then
                Return LoginRequired
            End If

            ' Every property not settled above, including all non-mail fields, gets the base class
            ' answer.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' The third argument on some registrations is the rule priority, and lower numbers run
        ''' first. IBAN and SWIFT at -1 run before the default rules, and the Exchange server check
        ''' at 5 and the BSB check at 10 run after them.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' CompanyNumber carries both a validation rule and a rule that copies it into
            ' TaxNumber. The copy acts only when RuleState is PropertyHasChanged.
            ValidationRules.AddRule(AddressOf CheckTaxNumber, _CompanyNumberProperty)
            ValidationRules.AddRule(AddressOf CopyCompanyNumberToTaxNumber, _CompanyNumberProperty)
            ValidationRules.AddRule(AddressOf CheckBranchNumber, _CompanyBranchNumberProperty)
            ValidationRules.AddRule(AddressOf CheckCompanyLogoSize, _CompanyLogoProperty)
            ' ServerConfigurationRequired is attached to three properties. It reads whichever
            ' property triggered it through e.PropertyName, so one method serves all three.
            ValidationRules.AddRule(AddressOf ServerConfigurationRequired, _EmailServerProperty)
            ValidationRules.AddRule(AddressOf ServerConfigurationRequired, _FromAddressProperty)
            ValidationRules.AddRule(AddressOf ServerConfigurationRequired, _EmailTypeProperty)
            ValidationRules.AddRule(AddressOf ServerLoginConfigurationRequired, _UserNameProperty)
            ValidationRules.AddRule(AddressOf ServerLoginConfigurationRequired, _PasswordProperty)
            ' ChangeSSLPort and ChangeEmailType change other properties instead of validating.
            ' Both return True, so they never add a broken rule of their own.
            ValidationRules.AddRule(AddressOf ChangeSSLPort, _UseSSLProperty)
            ValidationRules.AddRule(AddressOf ChangeEmailType, _EmailTypeProperty)
            ValidationRules.AddRule(AddressOf CheckValidExchangeServer, _EmailServerProperty, 5)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.CheckBSB, _BankBranchNumberProperty, 10)
            ValidationRules.AddRule(AddressOf CountryRules.ValidIBAN, _IBANProperty, -1)
            ValidationRules.AddRule(AddressOf CountryRules.ValidSWIFT, _SWIFTProperty, -1)

            ' These dependencies make an edit to LoginRequired re-check UserName and Password, so
            ' their required-value messages appear or clear as the flag changes.
            ValidationRules.AddDependentProperty(_LoginRequiredProperty, _UserNameProperty)
            ValidationRules.AddDependentProperty(_LoginRequiredProperty, _PasswordProperty)
        End Sub

        ' Our logo shouldnt really be bigger than 1mb, lets show information at 1MB, and a warning at 2 or more
        Public Shared Function CheckCompanyLogoSize(target As Company, e As RuleArgs) As Boolean
            ' A missing logo always passes.
            If (target.CompanyLogo Is Nothing) Then Return True

            ' The cases are tested top to bottom, so the 2MB test (2,097,152 bytes) must come
            ' first. A 3,000,000-byte logo gives the warning, a 1,500,000-byte logo falls to the
            ' 1MB test (1,048,576 bytes) and gives information, and a logo of exactly 1,048,576
            ' bytes passes.
            Select Case target.CompanyLogo.Length
                Case Is > 1024 * 1024 * 2
                    ' The severity is set on the RuleArgs before returning False, so the broken
                    ' rule is reported at this level and not at the default one.
                    e.Severity = RuleSeverity.Warning
                    e.Description = "Images larger than 2MB could cause storage and performance issues"
                    Return False
                Case Is > 1024 * 1024
                    e.Severity = RuleSeverity.Information
                    e.Description = "Images larger than 1MB could cause storage and performance issues"
                    Return False
            End Select

            Return True
        End Function

        Public Shared Function CheckValidExchangeServer(target As Company, e As RuleArgs) As Boolean
            ' Only Exchange and Office365 treat the server as a web service address. Every other
            ' type passes without a check.
            If target.EmailType = Enumerations.EmailType.Exchange OrElse target.EmailType = Enumerations.EmailType.Office365 Then
                Dim m As Match = Regex.Match(target.EmailServer, "^https:\/\/.{1,}\/ews\/exchange.asmx$", RegexOptions.IgnoreCase)
                If Not m.Success Then
                    e.Severity = RuleSeverity.Warning
                    ' The message inserts the enum name of the current type, so it names either
                    ' Exchange or Office365.
                    e.Description = $"{target.EmailType.ToString()} server should be in the format https://<url>/ews/exchange.asmx"
                    Return False
                End If
            End If

            Return True
        End Function

        'This rule resets all the email properties to be null or cleared and sets the common defaults for the selected email type.
        Public Shared Function ChangeEmailType(target As Company, e As RuleArgs) As Boolean
            ' The rule acts only when RuleState is PropertyHasChanged, so a real change of
            ' EmailType resets the settings but a recheck under another state, such as the OnFetch
            ' one at the end, does not.
            If (target.RuleState <> ValidationRuleState.PropertyHasChanged) Then Return True

            ' The bypass is needed because CanWriteProperty already reports most of these fields
            ' as read-only for the new type, and the assignments would otherwise be refused.
            Using (target.BypassPropertyChecks)
                ' Outlook and Exchange share one reset: credentials, from, reply-to and BCC are
                ' cleared, reply-to-user, login and SSL are turned off, and the port becomes 25.
                If target.EmailType = Enumerations.EmailType.Outlook OrElse target.EmailType = Enumerations.EmailType.Exchange Then
                    target.UserName = String.Empty
                    target.Password = String.Empty
                    target.FromAddress = String.Empty
                    target.ReplyTo = String.Empty
                    target.ReplyToUser = False
                    target.BCC = String.Empty
                    target.LoginRequired = False
                    target.UseSSL = False
                    target.EmailServerPort = 25
                End If

                ' Outlook also clears the server, while Exchange keeps it for
                ' CheckValidExchangeServer.
                If target.EmailType = Enumerations.EmailType.Outlook Then
                    target.EmailServer = String.Empty
                End If

                ' Office365 keeps any existing credentials, from and reply-to values, and fixes
                ' port 25 with SSL and login on. Because LoginRequired becomes True, UserName and
                ' Password turn writable and required.
                If target.EmailType = Enumerations.EmailType.Office365 Then
                    target.EmailServerPort = 25
                    target.LoginRequired = True
                    target.UseSSL = True
                    target.BCC = String.Empty
                End If
            End Using

            ' All rules are re-checked under the OnFetch state, which refreshes the broken rules
            ' for the fields just reset. This rule, CopyCompanyNumberToTaxNumber and ChangeSSLPort
            ' return at their first line in that state.
            target.CheckRules(ValidationRuleState.OnFetch)

            Return True
        End Function

        Public Shared Function CheckTaxNumber(target As Company, e As RuleArgs) As Boolean
            ' An empty or Nothing company number passes. Otherwise CountryRules.ValidTaxFileNumber
            ' decides the result and supplies its message.
            If String.IsNullOrEmpty(target.CompanyNumber) = False Then
                Return CountryRules.ValidTaxFileNumber(target, e)
            End If

            Return True
        End Function

        Public Shared Function CopyCompanyNumberToTaxNumber(target As Company, e As RuleArgs) As Boolean
            If (target.RuleState <> ValidationRuleState.PropertyHasChanged) Then Return True

            ' The dirty check means only an edited company number is copied, not one that was
            ' merely re-validated.
            If target.FieldManager.IsFieldDirty(_CompanyNumberProperty) Then
                ' In the MLS and SGP database countries the two numbers are kept apart, so
                ' TaxNumber is left unchanged.
                If UserDefaultManager.GetManager.CM.DatabaseCountry <> CountryInfo.MLS.Code AndAlso UserDefaultManager.GetManager.CM.DatabaseCountry <> CountryInfo.SGP.Code Then
                    ' The value is assigned through the property setter and not LoadProperty, so
                    ' TaxNumber becomes dirty and goes through its own write checks.
                    target.TaxNumber = target.CompanyNumber
                End If
            End If

            Return True
        End Function

        Public Shared Function CheckBranchNumber(target As Company, e As RuleArgs) As Boolean
            ' Outside AUS the branch number is not validated at all, and an empty value passes in
            ' every country.
            If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code Then
                If String.IsNullOrEmpty(target.CompanyBranchNumber) = False Then
                    ' The length test and the start-anchored pattern together require exactly
                    ' three digits: "042" passes, while "42" and "04A" fail. No severity is set,
                    ' so the RuleArgs default applies.
                    If target.CompanyBranchNumber.Length <> 3 OrElse Regex.Match(target.CompanyBranchNumber, "^\d{3}").Success = False Then
                        e.Description = "The Branch Number is not valid, it must be 3 digits."
                        Return False
                    End If
                End If
            End If
            Return True
        End Function

        Private Shared Function ServerConfigurationRequired(target As Company, e As RuleArgs) As Boolean
            ' Outlook needs no server settings, so nothing is required.
            If target.EmailType = Enumerations.EmailType.Outlook Then
                Return True
            End If

            ' Exchange needs the server but not a from address. For Office365 both the server and
            ' the from address must have a value.
            If target.EmailType = Enumerations.EmailType.Exchange AndAlso e.PropertyName.Equals(_FromAddressProperty.Name) Then
                Return True
            End If

            e.Description = $"{e.PropertyName.ToFriendlyName} requires a value"
            ' CallByName reads the triggering property by name at run time, and Convert.ToString
            ' turns Nothing into an empty string. Nothing, empty and whitespace-only values
            ' therefore all fail with the description set just above.
            Return Not String.IsNullOrWhiteSpace(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get, Nothing)))
        End Function

        Private Shared Function ServerLoginConfigurationRequired(target As Company, e As RuleArgs) As Boolean
            ' Without a login, the user name and password may stay blank.
            If Not target.LoginRequired Then
                Return True
            End If

            e.Description = $"{e.PropertyName.ToFriendlyName} requires a value"
            ' This is the same by-name read and blank test as ServerConfigurationRequired, applied
            ' to UserName and Password.
            Return Not String.IsNullOrWhiteSpace(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get, Nothing)))
        End Function

        Private Shared Function ChangeSSLPort(target As Company, e As RuleArgs) As Boolean
            If (target.RuleState <> ValidationRuleState.PropertyHasChanged) Then Return True

            ' The rule reacts only when UseSSL holds an unsaved change. Turning SSL on sets port
            ' 587, and turning it off sets 25.
            If target.FieldManager.IsFieldDirty(_UseSSLProperty) Then
                ' CanWriteProperty locks the port for the Outlook, Exchange and Office365 types,
                ' hence the bypass.
                Using (target.BypassPropertyChecks)
                    target.EmailServerPort = If(target.UseSSL, 587, 25)
                End Using
                ' The port's own rules are run explicitly after the bypassed assignment so its
                ' broken-rule state stays current.
                target.CheckRules(_EmailServerPortProperty)
            End If

            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor means instances come only through the data portal, via
        ''' GetObject.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' No criteria are passed, because the fetch reads the first row of the company view.
        ''' </summary>
        Public Shared Function GetObject() As Company
            Return DataPortal.Fetch(Of Company)()
        End Function

        Protected Overrides Sub DataPortal_Create()
            ' A Company can only be fetched. A create through the data portal raises an
            ' InvalidProgramException, so there is no path to a new, unsaved company.
            Throw New InvalidProgramException("This function should never be called")
        End Sub

        Private Sub DataPortal_Fetch()
            ' Both queries below share this one connection manager on the Platform connection.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0}", "[cm].[CompanyExpanded]")

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        ' Only the first row is read. An empty view raises DoesNotExistException,
                        ' so every Company starts from stored data.
                        If dr.Read Then
                            With dr
                                LoadProperty(_IdProperty, .GetInteger("CompanyId"))
                                LoadProperty(_CompanyNameProperty, .GetString("CompanyName"))
                                LoadProperty(_TradingNameProperty, .GetString("TradingName"))
                                LoadProperty(_CompanyNumberProperty, .GetString("CompanyNumber"))
                                LoadProperty(_TaxNumberProperty, .GetString("TaxNumber"))
                                LoadProperty(_CompanyBranchNumberProperty, .GetString("CompanyBranchNumber"))
                                LoadProperty(_Telephone1Property, .GetString("Telephone1"))
                                LoadProperty(_Telephone2Property, .GetString("Telephone2"))
                                LoadProperty(_FaxNumberProperty, .GetString("FaxNumber"))
                                LoadProperty(_EmailAddressProperty, .GetString("Email"))
                                LoadProperty(_WebsiteProperty, .GetString("Website"))
                                ' CompanyAddress.GetObject builds each of the three addresses from
                                ' the same reader row, telling them apart by AddressType.
                                LoadProperty(_PhysicalAddressProperty, CompanyAddress.GetObject(AddressType.Physical, dr))
                                LoadProperty(_PostalAddressProperty, CompanyAddress.GetObject(AddressType.Postal, dr))
                                LoadProperty(_DeliveryAddressProperty, CompanyAddress.GetObject(AddressType.Delivery, dr))
                                ' The base currency comes from its own call, not from this row.
                                LoadProperty(_BaseCurrencyProperty, Currency.GetBaseCurrency())
                                LoadProperty(_BankBranchNumberProperty, .GetString("BankBranchNumber"))
                                LoadProperty(_BankNameProperty, .GetString("BankName"))
                                LoadProperty(_IBANProperty, .GetString("IBAN"))
                                LoadProperty(_SWIFTProperty, .GetString("SWIFT"))
                                LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
                                LoadProperty(_AccountNameProperty, .GetString("AccountName"))
                                LoadProperty(_CompanyLogoProperty, CType(.GetValue("CompanyLogo"), Byte()))
                                ' LoadProperty does not run rules, so the logo size rule is run
                                ' explicitly and its size message is present as soon as the record
                                ' is loaded.
                                Me.CheckRules(_CompanyLogoProperty)
                            End With
                        Else
                            Throw New DoesNotExistException(GetType(Company))
                        End If
                    End Using
                End Using

                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0}", "[cm].[DefaultsExpanded]")
                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        ' A missing defaults row is not an error. The mail settings, skin, email
                        ' type and spell-check language simply keep their unloaded values.
                        If dr.Read Then
                            With dr
                                LoadProperty(_EmailServerProperty, .GetString("MailServer"))
                                LoadProperty(_PasswordProperty, .GetString("MailPassword"))
                                LoadProperty(_FromAddressProperty, .GetString("MailFrom"))
                                LoadProperty(_BCCProperty, .GetString("MailBCC"))
                                LoadProperty(_ReplyToProperty, .GetString("MailReplyTo"))
                                LoadProperty(_UserNameProperty, .GetString("MailUser"))
                                LoadProperty(_DefaultSkinProperty, .GetString("DefaultSkin"))
                                LoadProperty(_EmailTypeProperty, .GetEnum (Of Enumerations.EmailType)("EmailType"))
                                LoadProperty(_SpellCheckLanguageProperty, .GetEnum(Of SpellCheckLanguage)("SpellCheckLanguage"))
                                Dim intdummy As Integer
                                ' MailServerPort is stored as text. TryParse leaves 0 in intdummy
                                ' when the text is empty or not a number, so the port then loads
                                ' as 0.
                                Integer.TryParse(.GetString("MailServerPort"), intdummy)
                                LoadProperty(_EmailServerPortProperty, intdummy)
                                Dim boolDummy As Boolean
                                ' Boolean.TryParse accepts only "True" or "False" in any case,
                                ' which is the format SaveDefault writes. It sets the result to
                                ' False when parsing fails, so reusing boolDummy carries nothing
                                ' over; for example "1" loads as False.
                                Boolean.TryParse(.GetString("MailLoginRequired"), boolDummy)
                                LoadProperty(_LoginRequiredProperty, boolDummy)
                                Boolean.TryParse(.GetString("MailUseSSL"), boolDummy)
                                LoadProperty(_UseSSLProperty, boolDummy)
                                Boolean.TryParse(.GetString("MailReplyToUser"), boolDummy)
                                LoadProperty(_ReplyToUserProperty, boolDummy)
                            End With
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region " Saving "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate. The TransactionScope makes the company update,
        ''' the child saves and the defaults merge commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        Private Sub DoInsertUpdate()
            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[updateCompany]"
                    ' The parameter is sent as Now and declared InputOutput, so the procedure's
                    ' value can be read back into _LastModifiedDateTime after execution.
                    Dim dtmLastModifiedOn As SqlClient.SqlParameter = command.Parameters.AddWithValue("@LastModifiedOn", Now)
                    dtmLastModifiedOn.Direction = ParameterDirection.InputOutput

                    ' The same updateCompany procedure serves both insert and update, keyed by the
                    ' Id loaded in the fetch.
                    command.Parameters.AddWithValue("@CompanyId", Id)
                    command.Parameters.AddWithValue("@CompanyName", CompanyName)
                    command.Parameters.AddWithValue("@TradingName", TradingName)
                    command.Parameters.AddWithValue("@CompanyNumber", CompanyNumber)
                    command.Parameters.AddWithValue("@CompanyBranchNumber", CompanyBranchNumber)
                    command.Parameters.AddWithValue("@TaxNumber", TaxNumber)
                    command.Parameters.AddWithValue("@Telephone1", Telephone1)
                    command.Parameters.AddWithValue("@Telephone2", Telephone2)
                    command.Parameters.AddWithValue("@FaxNumber", FaxNumber)
                    command.Parameters.AddWithValue("@Email", EmailAddress)
                    command.Parameters.AddWithValue("@Website", Website)
                    command.Parameters.AddWithValue("@DefaultSkin", DefaultSkin)
                    command.Parameters.AddWithValue("@SpellCheckLanguage", SpellCheckLanguage)
                    command.Parameters.AddWithValue("@BankBranchNumber", BankBranchNumber)
                    command.Parameters.AddWithValue("@BankName", BankName)
                    command.Parameters.AddWithValue("@IBAN", IBAN)
                    command.Parameters.AddWithValue("@SWIFT", SWIFT)
                    command.Parameters.AddWithValue("@AccountNumber", AccountNumber)
                    command.Parameters.AddWithValue("@AccountName", AccountName)

                    ' A Nothing logo is sent as a typed VarBinary DBNull, where size -1 means max.
                    ' SqlClient does not send a parameter whose value is Nothing.
                    If CompanyLogo IsNot Nothing Then
                        command.Parameters.AddWithValue("@CompanyLogo", CompanyLogo)
                    Else
                        command.Parameters.Add("@CompanyLogo", SqlDbType.VarBinary, -1)
                        command.Parameters("@CompanyLogo").Value = DBNull.Value
                    End If

                    command.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    command.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    command.ExecuteNonQuery()

                    ' The output value is read only after ExecuteNonQuery, once the procedure has
                    ' set it.
                    _LastModifiedDateTime = DirectCast(dtmLastModifiedOn.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    ' Child objects are updated after the company row, still inside the same
                    ' transaction.
                    FieldManager.UpdateChildren(Me)
                End Using

                Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    ' One command is reused for every default. Each SaveDefault call clears its
                    ' parameters, adds a key and value, and executes it once.
                    command.CommandText = "[cm].[mergeDefault]"
                    ' Passing True for ForceSave on every call means all eleven mail settings are
                    ' written on each save, whether or not they changed.
                    SaveDefault(command, "EMAIL_TYPE", _EmailTypeProperty, True)
                    SaveDefault(command, "MAIL_SERVER", _EmailServerProperty, True)
                    SaveDefault(command, "MAIL_SERVER_PORT", _EmailServerPortProperty, True)
                    SaveDefault(command, "MAIL_USER", _UserNameProperty, True)
                    SaveDefault(command, "MAIL_PASSWORD", _PasswordProperty, True)
                    SaveDefault(command, "MAIL_LOGIN_REQUIRED", _LoginRequiredProperty, True)
                    SaveDefault(command, "MAIL_USE_SSL", _UseSSLProperty, True)
                    SaveDefault(command, "MAIL_FROM", _FromAddressProperty, True)
                    SaveDefault(command, "MAIL_REPLY_TO", _ReplyToProperty, True)
                    SaveDefault(command, "MAIL_REPLY_TO_USER", _ReplyToUserProperty, True)
                    SaveDefault(command, "MAIL_BCC", _BCCProperty, True)
                    command.ExecuteNonQuery()
                End Using

                ' The edit is logged only after both commands succeed, so an exception earlier
                ' leaves no log entry.
                ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Edit)
            End Using
        End Sub

        ''' <summary>
        ''' The method writes one key/value pair through the command passed in. The write is skipped
        ''' unless the field is dirty or ForceSave is set.
        ''' </summary>
        Private Sub SaveDefault(cm As SqlClient.SqlCommand, OptionKey As String, optionValue As IPropertyInfo, Optional ForceSave As Boolean = False)
            If FieldManager.IsFieldDirty(optionValue) Or ForceSave Then
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("@OptionKey", OptionKey)
                ' Booleans are written as their "True" or "False" text, which the fetch's
                ' Boolean.TryParse reads back. Other values, such as the port and EmailType, are
                ' passed as they are.
                cm.Parameters.AddWithValue("@OptionValue", If(optionValue.Type Is GetType(Boolean), ReadProperty(optionValue).ToString, ReadProperty(optionValue)))
                cm.ExecuteNonQuery()
            End If
        End Sub

#End Region

#Region " ILockable Implementation "

        Private ReadOnly Property ILockableDescription As String Implements ILockableObject.Description
            Get
                ' The lock description is fixed text, the same for every company.
                Return "Company Details"
            End Get
        End Property

        Private ReadOnly Property ILockableEntityId As Integer Implements ILockableObject.Id
            Get
                ' The lock entity id is the company Id loaded in the fetch.
                Return Me.Id
            End Get
        End Property

#End Region

    End Class

#End Region

End Namespace
