' Holds one currency as a CSLA business object: its code, display format, exchange rates, cash
' rounding and four general-ledger gain/loss accounts, stored in the [gl].[Currency] table.
' Instances come from DataPortal_Fetch, or from Child_Fetch for the row flagged IsBase. That row
' sets _isBaseCurrency, which then steers validation and CanWriteProperty. For a new currency,
' choosing a Code triggers ExistsInMasterList, which fills the remaining fields from the master
' currency list and sets the buy rate from GetLiveRate. Saves go through DoInsertUpdate, which
' calls the merge stored procedure and reads the generated id and timestamp back.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Common

    <Serializable>
    Public NotInheritable Class Currency
        Inherits Core.CalvefenBusinessBase(Of Currency)
        Implements Core.ILockableObject

        ''' <summary>
        ''' Format template for the live-rate request. GetLiveRate fills {0} with the user's default
        ''' company currency code (the base) and {1} with the requested currency code.
        ''' </summary>
        Friend Const LIVE_RATE_URL As String = "https://openexchangerates.org/api/latest.json?app_id=YOUR_APP_ID&base={0}&symbols={1}"

#Region " Constants "

        '''' <summary>
        '''' The maximum number of decimal places available for currencies precision
        '''' </summary>
        Friend Const EXCHANGE_RATE_PRECISION As Integer = 8

        ''' <summary>
        ''' The minimum exchange rate value significant to EXCHANGE_RATE_PRECISION
        ''' </summary>
        Friend Const MINIMUM_EXCHANGE_RATE_VALUE As Decimal = 0.00000001D

        ''' <summary>
        ''' The maximum exchange rate value with a maximum precision of 2
        ''' </summary>
        Friend Const MAXIMUM_EXCHANGE_RATE_VALUE As Decimal = 99999.99D

#End Region

#Region " Properties "

        ''' <summary>
        ''' Read-only to callers; set only from the fetched CurrencyId column or from the stored
        ''' procedure's output parameter after a save.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' The regular expression must match the whole value, so Code is exactly three uppercase
        ''' letters such as "EUR". It is also checked for uniqueness in the table and, on new
        ''' objects, against the master list.
        ''' </summary>
        <Required>
        <RegularExpression("[A-Z][A-Z][A-Z]")>
        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        <Required>
        <StringLength(50)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        <Required>
        <StringLength(5)>
        Public Property Symbol As String
            Get
                Return GetProperty(_SymbolProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SymbolProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SymbolProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Symbol)

        ''' <summary>
        ''' Number of minor-unit digits, 0 to 3. ValidCashRounding derives its bounds from this
        ''' value.
        ''' </summary>
        <Range(0, 3)>
        Public Property Decimals As Integer
            Get
                Return GetProperty(_DecimalsProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DecimalsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DecimalsProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Decimals)

        <StringLength(20)>
        Public Property MajorUnit As String
            Get
                Return GetProperty(_MajorUnitProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MajorUnitProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _MajorUnitProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MajorUnit)

        <StringLength(20)>
        Public Property MinorUnit As String
            Get
                Return GetProperty(_MinorUnitProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MinorUnitProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _MinorUnitProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MinorUnit)

        ''' <summary>
        ''' The whole value must match, so this is a single comma, period, slash or hyphen.
        ''' </summary>
        <RegularExpression("[,./-]")>
        <Required>
        Public Property DecimalSeparator As String
            Get
                Return GetProperty(_DecimalSeparatorProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DecimalSeparatorProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DecimalSeparatorProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DecimalSeparator)

        ''' <summary>
        ''' A single comma, period or whitespace character; not required, so an empty value passes.
        ''' </summary>
        <RegularExpression("[,.\s]")>
        Public Property ThousandSeparator As String
            Get
                Return GetProperty(_ThousandSeparatorProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ThousandSeparatorProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ThousandSeparatorProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ThousandSeparator)

        Public Property UnrealisedGainAccount As Integer
            Get
                Return GetProperty(_UnrealisedGainAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_UnrealisedGainAccountProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _UnrealisedGainAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnrealisedGainAccount)

        Public Property UnrealisedLossAccount As Integer
            Get
                Return GetProperty(_UnrealisedLossAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_UnrealisedLossAccountProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _UnrealisedLossAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnrealisedLossAccount)

        Public Property RealisedGainAccount As Integer
            Get
                Return GetProperty(_RealisedGainAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_RealisedGainAccountProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _RealisedGainAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RealisedGainAccount)

        Public Property RealisedLossAccount As Integer
            Get
                Return GetProperty(_RealisedLossAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_RealisedLossAccountProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _RealisedLossAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RealisedLossAccount)

        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        ''' <summary>
        ''' Valid range is 0.00000001 to 99999.99 inclusive.
        ''' </summary>
        <Range(MINIMUM_EXCHANGE_RATE_VALUE, MAXIMUM_EXCHANGE_RATE_VALUE)>
        Public Property BuyRate As Decimal
            Get
                Return GetProperty(_BuyRateProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to 8 places with midpoint away from zero before storing, e.g. 1.234567895
                ' becomes 1.23456790.
                SetProperty(_BuyRateProperty, Decimal.Round(value, EXCHANGE_RATE_PRECISION, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Private Shared ReadOnly _BuyRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BuyRate)

        <Range(MINIMUM_EXCHANGE_RATE_VALUE, MAXIMUM_EXCHANGE_RATE_VALUE)>
        Public Property SellRate As Decimal
            Get
                Return GetProperty(_SellRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_SellRateProperty, Decimal.Round(value, EXCHANGE_RATE_PRECISION, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Private Shared ReadOnly _SellRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SellRate)

        Public Property CashRounding As Decimal
            Get
                Return GetProperty(_CashRoundingProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_CashRoundingProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CashRoundingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CashRounding)

#End Region

#Region " Instance Fields "

        ''' <summary>
        ''' True only after DataPortal_Fetch reads IsBase from the row; new objects keep False. Base
        ''' currencies get their rates forced to 1, their accounts and rates locked, and only they
        ''' may edit CashRounding.
        ''' </summary>
        Private _isBaseCurrency As Boolean = False

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The trailing 5 on these rules is the CSLA rule priority; ValidCashRounding is added
            ' with the default priority. This rule rejects a Code already used by another
            ' CurrencyId in [gl].[Currency].
            ValidationRules.AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed,
                                               New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[gl].[Currency]", "Code", "CurrencyId", Nothing), 5)
            ValidationRules.AddRule(Of Currency)(AddressOf ExistsInMasterList, _CodeProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf CommonRules.ProfitAndLossAccountWarning, _RealisedGainAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf CommonRules.ProfitAndLossAccountWarning, _RealisedLossAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf CommonRules.BalanceSheetAccountWarning, _UnrealisedGainAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf CommonRules.BalanceSheetAccountWarning, _UnrealisedLossAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf DuplicateSymbol, _SymbolProperty, 5)

            ' Each account property gets the same three checks: presence and ledger validity, a
            ' P&L or balance-sheet type warning, and a changed-since-saved warning.
            ValidationRules.AddRule(Of Currency)(AddressOf ValidGeneralLedgerAccount, _RealisedGainAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf ValidGeneralLedgerAccount, _RealisedLossAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf ValidGeneralLedgerAccount, _UnrealisedGainAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf ValidGeneralLedgerAccount, _UnrealisedLossAccountProperty, 5)

            ValidationRules.AddRule(Of Currency)(AddressOf CheckOriginalAccount, _RealisedGainAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf CheckOriginalAccount, _RealisedLossAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf CheckOriginalAccount, _UnrealisedGainAccountProperty, 5)
            ValidationRules.AddRule(Of Currency)(AddressOf CheckOriginalAccount, _UnrealisedLossAccountProperty, 5)

            ValidationRules.AddRule(Of Currency)(AddressOf ValidCashRounding, _CashRoundingProperty)
        End Sub

        ''' <summary>
        ''' Skipped for the base currency, whose accounts cannot be written anyway. Otherwise it
        ''' reads the named account property via CallByName, fails with the required-field message
        ''' if RequiredAttribute rejects it, and then defers to the shared ledger check, which here
        ''' also demands that the account allow automatic postings.
        ''' </summary>
        Private Shared Function ValidGeneralLedgerAccount(ByVal target As Currency, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target._isBaseCurrency Then Return True

            Dim r As New RequiredAttribute
            ' Description is set before the test so the message is already in place if the
            ' required check fails.
            e.Description = r.ErrorMessage

            If Not r.IsValid(CallByName(target, e.PropertyName, CallType.Get)) Then Return False

            Return CommonRules.ValidGeneralLedgerAccount(target, New CommonRules.ValidGeneralLedgerAccountArgs(e.PropertyName) With {
                                                         .RequireAllowAutomaticPostings = True
                                                         })
        End Function

        ''' <summary>
        ''' Warning-only rule for saved currencies. It returns True during fetch-time or other
        ''' non-Normal rule passes and for new objects, so loading a record never raises it.
        ''' </summary>
        Private Shared Function CheckOriginalAccount(ByVal target As Currency, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.Normal OrElse target.IsNew Then Return True

            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "This account has been changed.  Adjustment postings may be required"

            ' Queries the stored account id for the column matching the property being checked and
            ' compares it with the current value. For example, stored 4100 with the property now
            ' 4200 gives False and shows the adjustment warning.
            Dim criteria As New Dictionary(Of String, Object)
            criteria.Add("@CurrencyId", target.Id)

            Dim sql As String = "SELECT {0} AS AccountID FROM {1} WHERE {2} = @CurrencyId"
            Dim origID As Integer

            Select Case e.PropertyName
                Case _RealisedGainAccountProperty.Name
                    sql = String.Format(sql, "RealisedGainAccountId", "[gl].[Currency]", "CurrencyId")
                    origID = target.RealisedGainAccount
                Case _RealisedLossAccountProperty.Name
                    sql = String.Format(sql, "RealisedLossAccountId", "[gl].[Currency]", "CurrencyId")
                    origID = target.RealisedLossAccount
                Case _UnrealisedGainAccountProperty.Name
                    sql = String.Format(sql, "UnrealisedGainAccountId", "[gl].[Currency]", "CurrencyId")
                    origID = target.UnrealisedGainAccount
                Case _UnrealisedLossAccountProperty.Name
                    sql = String.Format(sql, "UnrealisedLossAccountId", "[gl].[Currency]", "CurrencyId")
                    origID = target.UnrealisedLossAccount
            End Select

            ' A False result here only yields a warning, because Severity was set to Warning
            ' above.
            Return ScalarCommand.Execute(Of Integer)(sql, criteria) = origID

        End Function

        ''' <summary>
        ''' Bounds are 1 and 100000 divided by 10^Decimals. For Decimals = 2 they become 0.01 and
        ''' 1000, so a CashRounding of 0.005 is rejected. Non-base currencies always pass, since
        ''' CanWriteProperty stops them editing CashRounding.
        ''' </summary>
        Private Shared Function ValidCashRounding(ByVal target As Currency, ByVal e As Csla.Validation.RuleArgs) As Boolean
            'Extra validation on BaseCurrency only
            If target._isBaseCurrency Then
                Dim _MinimumCashRounding As Decimal = Decimal.One.SafeDivide(CDec(Math.Pow(10, target.Decimals)))
                Dim _MaximumCashRounding As Decimal = 100000D.SafeDivide(CDec(Math.Pow(10, target.Decimals)))
                If Not target.CashRounding.Between(_MinimumCashRounding, _MaximumCashRounding) Then
                    e.Description = String.Format("Cash rounding must be between {0} and {1}", _MinimumCashRounding, _MaximumCashRounding)
                    Return False
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Warns, without blocking the save, when a foreign currency reuses the company's base
        ''' currency symbol. The base currency itself is exempt.
        ''' </summary>
        Private Shared Function DuplicateSymbol(ByVal target As Currency, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not target._isBaseCurrency AndAlso CompanyInfo.GetObject().CurrencySymbol = target.Symbol Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "This symbol is the same as your base currency and may be ambiguous"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs only for new objects. Saved currencies cannot change Code, so it always passes for
        ''' them.
        ''' </summary>
        Private Shared Function ExistsInMasterList(ByVal target As Currency, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.IsNew Then

                ' Static local, so the master list is loaded once and then reused by every later
                ' call, across all Currency instances.
                Static _oList As Core.Primitive.CurrencyInfoList = Core.Primitive.CurrencyInfoList.GetList
                Dim _oCurrency = _oList.FirstOrDefault(Function(o) o.Code = target.Code)
                Dim _oProperty = target.FieldManager.GetRegisteredProperties.First(Function(prop) prop.Name = e.PropertyName)

                If _oCurrency Is Nothing Then
                    e.Description = "Currency does not exist in Master List"
                    Return False
                End If

                ' Copies the master values only when Code has just been edited. That keeps user
                ' changes to symbol, rates and the like from being overwritten on later rule runs.
                If target.FieldManager.IsFieldDirty(_oProperty) Then
                    ' BypassPropertyChecks lets these assignments go through even though
                    ' CanWriteProperty would refuse them while Code is still considered empty or
                    ' the field is locked.
                    Using target.BypassPropertyChecks
                        target.Symbol = _oCurrency.Symbol
                        target.Decimals = _oCurrency.Decimals
                        target.MajorUnit = _oCurrency.MajorUnit
                        target.MinorUnit = _oCurrency.MinorUnit
                        target.Description = _oCurrency.Description
                        target.DecimalSeparator = _oCurrency.DecimalSeparator
                        target.ThousandSeparator = _oCurrency.ThousandSeparator
                        ' The sell rate starts equal to the live buy rate. Both still pass through
                        ' the 8-place rounding in their setters.
                        target.BuyRate = GetLiveRate(target.Code)
                        target.SellRate = target.BuyRate
                        target.CashRounding = _oCurrency.CashRounding

                        'Reset the dirty flag on the changed value
                        target.FieldManager.GetFieldData(_oProperty).MarkClean()
                        ' Code is marked clean before CheckRules is called. When this rule runs
                        ' again inside that call, it therefore skips the copy and cannot loop or
                        ' reapply the master values.
                        target.CheckRules()
                    End Using
                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Requests the latest rate for Code against the user's default company currency. The text
        ''' after the "rates": { marker has braces, line feeds and quotes removed and is split on
        ''' colons; the second piece, parsed with invariant culture, is the rate. For example, a
        ''' body containing "rates": {"EUR": 0.9} yields 0.9.
        ''' </summary>
        Public Shared Function GetLiveRate(Code As String) As Decimal

            Try
                Using client As New System.Net.WebClient
                    Dim url As String = String.Format(LIVE_RATE_URL, UserDefaultManager.GetManager.CM.Currency.Code, Code)
                    Dim data As String = client.DownloadString(url)
                    Dim Rate As Decimal = Convert.ToDecimal(data.Substring(data.IndexOf("""rates"": {") + 10).Replace("{", "").Replace("}", "").Replace(vbLf, "").Replace("""", "").Split(Convert.ToChar(":")).ToList()(1).Trim, System.Globalization.CultureInfo.InvariantCulture)

                    ' A zero or negative rate falls back to 1, which also keeps the value inside
                    ' the BuyRate range.
                    If Rate > Decimal.Zero Then Return Rate Else Return Decimal.One

                End Using
            Catch ex As System.Exception

                ' Any failure, whether network or parsing, returns 1 rather than throwing, so
                ' assigning a Code never fails because the rate service is unreachable.
                Return Decimal.One

            End Try

        End Function

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' Locks the fields in this order. The base currency cannot change Decimals, its four
        ''' accounts or its rates, and only it can change CashRounding. A saved record cannot change
        ''' Code. A new record with an empty Code accepts only Code. A saved record cannot change
        ''' its rates. Whatever remains falls to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If _isBaseCurrency AndAlso propertyName.Equals(_DecimalsProperty.Name) Then Return False
            If _isBaseCurrency AndAlso propertyName.Equals(_RealisedGainAccountProperty.Name) Then Return False
            If _isBaseCurrency AndAlso propertyName.Equals(_UnrealisedGainAccountProperty.Name) Then Return False
            If _isBaseCurrency AndAlso propertyName.Equals(_RealisedLossAccountProperty.Name) Then Return False
            If _isBaseCurrency AndAlso propertyName.Equals(_UnrealisedLossAccountProperty.Name) Then Return False
            If _isBaseCurrency AndAlso propertyName.Equals(_BuyRateProperty.Name) Then Return False
            If _isBaseCurrency AndAlso propertyName.Equals(_SellRateProperty.Name) Then Return False

            If Not _isBaseCurrency AndAlso propertyName.Equals(_CashRoundingProperty.Name) Then Return False
            If Not IsNew AndAlso propertyName.Equals(_CodeProperty.Name) Then Return False

            'Allow code be set when not populated
            If IsNew AndAlso String.IsNullOrEmpty(Me.Code) AndAlso Not propertyName.Equals(_CodeProperty.Name) Then Return False

            If Not IsNew AndAlso propertyName.Equals(_BuyRateProperty.Name) Then Return False
            If Not IsNew AndAlso propertyName.Equals(_SellRateProperty.Name) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so instances are created only through the data portal and the factory methods.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves the code to a CurrencyId, then loads through the id overload. A code with no
        ''' row raises DoesNotExistException.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As Currency

            Dim id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "CurrencyId", "[gl].[Currency]", "Code"),
                                                    "@Code", code)

            If id.HasValue Then
                Return GetObject(id.Value)
            Else
                Throw New Core.Exception.DoesNotExistException(GetType(Currency))
            End If

        End Function

        ''' <summary>
        ''' Loads the row flagged IsBase as a child object through Child_Fetch.
        ''' </summary>
        Friend Shared Function GetBaseCurrency() As Currency
            Return DataPortal.FetchChild(Of Currency)()
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' LoadProperty sets the defaults without running setters, rules or CanWriteProperty:
        ''' active, comma and period separators, and both rates at 1.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            LoadProperty(_ActiveProperty, True)
            LoadProperty(_ThousandSeparatorProperty, ",")
            LoadProperty(_DecimalSeparatorProperty, ".")
            LoadProperty(_BuyRateProperty, Decimal.One)
            LoadProperty(_SellRateProperty, Decimal.One)

            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one row by CurrencyId, throwing DoesNotExistException when no row is found.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Currency, Integer))

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CurrencyId", "[gl].[Currency]", "CurrencyId")
                    cmd.Parameters.AddWithValue("@CurrencyId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then
                            Throw New Core.Exception.DoesNotExistException(GetType(Currency))
                        Else
                            With dr
                                LoadProperty(_IdProperty, .GetInteger("CurrencyId"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_SymbolProperty, .GetString("Symbol"))
                                LoadProperty(_DecimalsProperty, .GetInteger("Decimals"))
                                LoadProperty(_MajorUnitProperty, .GetString("MajorUnit"))
                                LoadProperty(_MinorUnitProperty, .GetString("MinorUnit"))
                                LoadProperty(_DecimalSeparatorProperty, .GetString("DecimalSeparator"))
                                LoadProperty(_ThousandSeparatorProperty, .GetString("ThousandSeparator"))
                                LoadProperty(_UnrealisedGainAccountProperty, .GetInteger("UnrealisedGainAccountId"))
                                LoadProperty(_UnrealisedLossAccountProperty, .GetInteger("UnrealisedLossAccountId"))
                                LoadProperty(_RealisedGainAccountProperty, .GetInteger("RealisedGainAccountId"))
                                LoadProperty(_RealisedLossAccountProperty, .GetInteger("RealisedLossAccountId"))
                                ' _isBaseCurrency must be read before the rates, because for the
                                ' base currency the stored rates are ignored and both are loaded
                                ' as 1.
                                _isBaseCurrency = .GetBoolean("IsBase")
                                LoadProperty(_BuyRateProperty, If(_isBaseCurrency, Decimal.One, .GetDecimal("BuyRate")))
                                LoadProperty(_SellRateProperty, If(_isBaseCurrency, Decimal.One, .GetDecimal("SellRate")))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_CashRoundingProperty, .GetDecimal("CashRounding"))

                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                ' Runs the rules in the OnFetch state, so CheckOriginalAccount
                                ' stays silent right after loading.
                                CheckRules(ValidationRuleState.OnFetch)
                            End With
                        End If
                    End Using
                End Using
            End Using

        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Currency, Integer))
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[deleteCurrency]"
                    cmd.Parameters.AddWithValue("@CurrencyId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        Private Sub DoInsertUpdate()

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' When an existing record is being deactivated, InactiveDeleteRule is asked
                ' whether the currency may be made inactive before anything is written.
                If Not IsNew AndAlso Me.Active = False Then InactiveDeleteRule.CanMakeRecordInactive(GetType(Currency), Id, True)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[mergeCurrency]"

                    ' Id and LastModifiedOn are InputOutput parameters. The procedure returns the
                    ' new or existing id and the stored timestamp, and both are read back once it
                    ' has run.
                    Dim idParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@CurrencyId", Id)
                    idParam.Direction = ParameterDirection.InputOutput

                    Dim modifiedOnParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    modifiedOnParam.Direction = ParameterDirection.InputOutput

                    With cmd.Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@Symbol", Symbol)
                        .AddWithValue("@Decimals", Decimals)
                        .AddWithValue("@MajorUnit", MajorUnit)
                        .AddWithValue("@MinorUnit", MinorUnit)
                        .AddWithValue("@DecimalSeparator", DecimalSeparator)
                        .AddWithValue("@ThousandSeparator", ThousandSeparator)
                        .AddWithValue("@UnrealisedGainAccountId", UnrealisedGainAccount)
                        .AddWithValue("@UnrealisedLossAccountId", UnrealisedLossAccount)
                        .AddWithValue("@RealisedGainAccountId", RealisedGainAccount)
                        .AddWithValue("@RealisedLossAccountId", RealisedLossAccount)
                        ' Rates are rounded again here because values set through LoadProperty,
                        ' such as in DataPortal_Fetch, bypass the setters' rounding.
                        .AddWithValue("@BuyRate", Decimal.Round(BuyRate, EXCHANGE_RATE_PRECISION, MidpointRounding.AwayFromZero))
                        .AddWithValue("@SellRate", Decimal.Round(SellRate, EXCHANGE_RATE_PRECISION, MidpointRounding.AwayFromZero))
                        .AddWithValue("@CashRounding", Me.CashRounding)
                        .AddWithValue("@IsActive", Me.Active)
                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With

                    cmd.ExecuteNonQuery()

                    LoadProperty(_IdProperty, DirectCast(idParam.Value, Integer))
                    _LastModifiedDateTime = DirectCast(modifiedOnParam.Value, Date)
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName

                    ' IsNew is still True at this point in the save, so a first insert also copies
                    ' the modification stamp and user into the creation fields.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' The log entry is written as Insert or Update based on the same IsNew test.
                    Admin.ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Lets the currency be saved as a child object, such as the one GetBaseCurrency returns,
        ''' using the same merge logic as a root save.
        ''' </summary>
        Private Sub Child_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Looks up the CurrencyId of the row with IsBase = 1 and reuses DataPortal_Fetch, which
        ''' also sets _isBaseCurrency from that row.
        ''' </summary>
        Private Sub Child_Fetch()
            Dim value As Integer = ScalarCommand.Execute(Of Integer)(
                                                 String.Format("SELECT {0} FROM {1} WHERE {2} = 1",
                                                 "CurrencyId", "[gl].[Currency]", "IsBase"))
            DataPortal_Fetch(New SingleCriteria(Of Currency, Integer)(value))

        End Sub

#End Region

#Region " ILockableObject "

        ''' <summary>
        ''' Explicit interface implementations that pass Description and Id through to
        ''' ILockableObject callers.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements Core.ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id As Integer Implements Core.ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

    End Class

End Namespace
