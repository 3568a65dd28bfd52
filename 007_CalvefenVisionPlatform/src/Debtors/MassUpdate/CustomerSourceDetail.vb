' Loads the customers a mass update would touch and keeps each one's current values for the
' updatable fields, with an Include flag the user can clear per row.
' CustomerSourceDetailList.GetList runs its Child_Fetch, which calls the
' [dr].[CustomerMassUpdateWizard] stored procedure with ten table-valued filters. It then turns
' each result row into a CustomerSourceDetail through GetObject. Each row also receives the name
' of the field being changed and the target value's id, loads its columns and runs its validation
' rules, so any currency warning or notice is attached as soon as the row exists. The single
' custom rule is registered on Include, so setting Include reruns it.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel
Imports System.Drawing.Design
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.MassUpdate

    ''' <summary>
    ''' Only Include has a setter. Every other value is written once by Child_Fetch with
    ''' LoadProperty, which in CSLA bypasses rules and change tracking.
    ''' </summary>
    <Serializable()>
    Public Class CustomerSourceDetail : Inherits Core.CalvefenGeneralBusinessBase(Of CustomerSourceDetail)
        Implements Core.MassUpdate.ISourceDetail

#Region " Business Methods "
#Region "Properties"

#Region "Public Interface"

        ''' <summary>
        ''' Code, Description, Id and Include implement ISourceDetail, the members the mass-update
        ''' code can read without knowing the customer type.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code As String Implements ISourceDetail.Code
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String Implements ISourceDetail.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Holds the CustomerId column. The currency rule passes it to HasTransactionsRule to
        ''' decide whether this customer already has transactions.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ISourceDetail.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
        ''' <summary>
        ''' SetProperty marks the object dirty and reruns the rules attached to this property, so
        ''' every toggle re-evaluates CheckTransactionsAndCurrency.
        ''' </summary>
        Public Property [Include] As Boolean Implements ISourceDetail.Include
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Group)
        ''' <summary>
        ''' The editor type name in this attribute matches the one CustomerPropertyDetailList gives
        ''' for the same field. Eleven properties here carry the attribute; the plain decimal,
        ''' boolean and text values do not.
        ''' </summary>
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.CustomerGroupLookUpEdit")>
        Public ReadOnly Property Group As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Private Shared ReadOnly _CurrencyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CurrencyId)
        ''' <summary>
        ''' Not one of the updatable fields. It exists so the rule can compare this customer's
        ''' currency id with the target id.
        ''' </summary>
        Public ReadOnly Property CurrencyId As Integer
            Get
                Return GetProperty(_CurrencyIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Industry)
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.IndustryLookUpEdit")>
        Public ReadOnly Property Industry As Integer
            Get
                Return GetProperty(_IndustryProperty)
            End Get
        End Property

        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Territory)
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.TerritoryLookUpEdit")>
        Public ReadOnly Property Territory As Integer
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit")>
        Public ReadOnly Property SortCode As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriceScaleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScale)
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.PriceScaleLookUpEdit")>
        Public ReadOnly Property PriceScale As Integer
            Get
                Return GetProperty(_PriceScaleProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountingMethodProperty As PropertyInfo(Of Enumerations.AccountingMethod) = RegisterProperty(Of Enumerations.AccountingMethod)(Function(c) c.AccountingMethod)
        ''' <summary>
        ''' For enumeration-backed fields, the attribute also passes the enumeration type as a
        ''' second argument.
        ''' </summary>
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", GetType(Enumerations.AccountingMethod))>
        Public ReadOnly Property AccountingMethod As Enumerations.AccountingMethod
            Get
                Return GetProperty(_AccountingMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TradingTerms)
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.TradingTermLookupEdit")>
        Public ReadOnly Property TradingTerms As Integer
            Get
                Return GetProperty(_TradingTermsProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxStatusProperty As PropertyInfo(Of Enumerations.CustomerTaxStatus) = RegisterProperty(Of Enumerations.CustomerTaxStatus)(Function(c) c.TaxStatus)
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", GetType(Enumerations.CustomerTaxStatus))>
        Public ReadOnly Property TaxStatus As Enumerations.CustomerTaxStatus
            Get
                Return GetProperty(_TaxStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' Declared Decimal, but Child_Fetch reads the value with GetInteger and widens it with
        ''' CDec. The value held therefore has no fractional part; the same applies to CreditLimit.
        ''' </summary>
        Private Shared ReadOnly _InterestRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InterestRate)
        Public ReadOnly Property InterestRate As Decimal
            Get
                Return GetProperty(_InterestRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditLimitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CreditLimit)
        Public ReadOnly Property CreditLimit As Decimal
            Get
                Return GetProperty(_CreditLimitProperty)
            End Get
        End Property

        Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)
        Public ReadOnly Property PromptPaymentDiscount As Decimal
            Get
                Return GetProperty(_PromptPaymentDiscountProperty)
            End Get
        End Property

        Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)
        Public ReadOnly Property PromptPaymentText As String
            Get
                Return GetProperty(_PromptPaymentTextProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProspectiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Prospective)
        Public ReadOnly Property Prospective As Boolean
            Get
                Return GetProperty(_ProspectiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceNumberRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReferenceNumberRequired)
        Public ReadOnly Property ReferenceNumberRequired As Boolean
            Get
                Return GetProperty(_ReferenceNumberRequiredProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.AnalysisCodeLookUpEdit")>
        Public ReadOnly Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.SalesRepresentativeLookUpEdit")>
        Public ReadOnly Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingMethodProperty As PropertyInfo(Of Enumerations.WithholdingAmountWithheldMethod) = RegisterProperty(Of Enumerations.WithholdingAmountWithheldMethod)(Function(c) c.WithholdingMethod)
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", GetType(Enumerations.WithholdingAmountWithheldMethod))>
        Public ReadOnly Property WithholdingMethod As Enumerations.WithholdingAmountWithheldMethod
            Get
                Return GetProperty(_WithholdingMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingRate)
        Public ReadOnly Property WithholdingRate As Decimal
            Get
                Return GetProperty(_WithholdingRateProperty)
            End Get
        End Property

        ''' <summary>
        ''' These four voluntary properties are loaded from the shorter column names VoluntaryUsed,
        ''' VoluntaryRate, VoluntaryMinimumThreshold and VoluntaryMaximumThreshold.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.VoluntaryAmountWithheldUsed)
        Public ReadOnly Property VoluntaryAmountWithheldUsed As Boolean
            Get
                Return GetProperty(_VoluntaryAmountWithheldUsedProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldRate)
        Public ReadOnly Property VoluntaryAmountWithheldRate As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMinimumThreshold)
        Public ReadOnly Property VoluntaryAmountWithheldMinimumThreshold As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMaximumThreshold)
        Public ReadOnly Property VoluntaryAmountWithheldMaximumThreshold As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)
        Public ReadOnly Property WithholdingAmountWithheldMinimumThreshold As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)
        Public ReadOnly Property WithholdingAmountWithheldMaximumThreshold As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
            End Get
        End Property

#End Region

#End Region

#Region "Validation Rules"

        ''' <summary>
        ''' The base call comes first so rules registered by the base class are kept. The custom
        ''' rule is attached to Include with priority 10, placing it after any lower-numbered rules
        ''' on that property.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of CustomerSourceDetail)(New RuleHandler(Of CustomerSourceDetail, RuleArgs)(AddressOf CheckTransactionsAndCurrency) _
                                        , _IncludeProperty, 10)

        End Sub

        ''' <summary>
        ''' Passes (returns True) unless RuleState is Normal, the field being changed is "GroupId"
        ''' and the stored target id differs from CurrencyId. Example: the target id is 5 and
        ''' CurrencyId is 3. If the customer has transactions, Include is forced to False with a
        ''' warning. If it has none and Include is True, an information notice is raised instead. If
        ''' the user then clears Include on a row without transactions, the rule passes and the
        ''' notice disappears.
        ''' </summary>
        Private Shared Function CheckTransactionsAndCurrency(target As CustomerSourceDetail, e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.Normal Then
                ' Equals is called on _propertyToChange, so a row built with a Nothing field name
                ' would throw here once RuleState is Normal. The comparison is case-sensitive.
                If target._propertyToChange.Equals("GroupId") AndAlso target._targetValueToChangeToId <> target.CurrencyId Then
                    ' This lookup is repeated on every run that reaches this branch, including
                    ' each time the user re-ticks Include.
                    Dim hasTransactions As Boolean = HasTransactionsRule.TransactionsExist(GetType(Customer), target.Id)
                    If hasTransactions Then
                        e.Description = "Cannot change to selected group as it uses a different currency and transactions exist for this customer."
                        ' LoadProperty changes Include without rerunning its rules, which avoids
                        ' re-entering this rule. If the user ticks the row again, SetProperty
                        ' reruns the rule and it clears the flag once more, so such a customer
                        ' cannot stay included.
                        target.LoadProperty(_IncludeProperty, False)
                        ' In CSLA, Warning and Information results are listed as broken rules but
                        ' do not make IsValid false. Only Error severity would block saving.
                        e.Severity = RuleSeverity.Warning
                        Return False
                    Else
                        ' The notice is raised only while the row is included, because an excluded
                        ' customer will not have its group changed.
                        If target.Include = True Then
                            e.Description = "Customer group uses a different currency to the current group for this customer."
                            e.Severity = RuleSeverity.Information
                            Return False
                        End If
                    End If
                End If
            End If
            ' True means the rule passed and any earlier broken entry from this rule is cleared.
            Return True
        End Function

#End Region

#End Region

#Region " Cache "

#Region " Constructors "

        ''' <summary>
        ''' Held per instance. Child_Fetch stores the values passed to GetObject, and the rule
        ''' reads them on every later run of this row.
        ''' </summary>
        Private _propertyToChange As String
        Private _targetValueToChangeToId As Integer

        ''' <summary>
        ''' Private so instances can only be created through the data portal in GetObject.
        ''' </summary>
        Private Sub New()

        End Sub
#End Region

#End Region

#Region " Dal "

        ''' <summary>
        ''' The values are passed to Child_Fetch and stored before CheckRules, because Child_Fetch
        ''' ends with CheckRules, and the rule reads them.
        ''' </summary>
        Friend Shared Function GetObject(ByVal propertyToChange As String, ByVal edr As ExtendedSafeDataReader, targetValueToChangeToId As Integer) As CustomerSourceDetail
            Return DataPortal.FetchChild(Of CustomerSourceDetail)(edr, propertyToChange, targetValueToChangeToId)
        End Function

        ''' <summary>
        ''' Columns are read by name, so the stored procedure's result must supply every column used
        ''' below. Description comes from "Name" and Id from "CustomerId".
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal propertyToChange As String, ByVal targetValueToChangeToId As Integer)
            _propertyToChange = propertyToChange
            ' Keeps the target id alongside the field name so the rule can compare it with
            ' CurrencyId.
            _targetValueToChangeToId = targetValueToChangeToId
            With edr
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Name"))
                LoadProperty(_IdProperty, .GetInteger("CustomerId"))
                ' Every fetched customer starts included. The CheckRules call at the end of this
                ' method is the only place that may clear it before the user sees the row.
                LoadProperty(_IncludeProperty, True)
                LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_ProspectiveProperty, .GetBoolean("IsProspective"))

                LoadProperty(_GroupProperty, edr.GetInteger("GroupId"))
                ' GetInteger is used even though the property is Decimal. For example, a stored
                ' 1500 becomes 1500D, and any fraction is not kept.
                LoadProperty(_CreditLimitProperty, CDec(.GetInteger("CreditLimit")))
                LoadProperty(_InterestRateProperty, CDec(.GetInteger("InterestRate")))
                LoadProperty(_TerritoryProperty, .GetInteger("TerritoryId"))
                LoadProperty(_IndustryProperty, .GetInteger("IndustryId"))
                ' LoadPropertyConvert turns the integer column into the enumeration type of the
                ' property. AccountingMethod and WithholdingMethod are loaded the same way.
                LoadPropertyConvert(_TaxStatusProperty, .GetInteger("TaxStatusId"))

                LoadProperty(_PriceScaleProperty, .GetInteger("PriceScaleId"))
                LoadProperty(_TradingTermsProperty, .GetInteger("TradingTermId"))
                LoadPropertyConvert(_AccountingMethodProperty, .GetInteger("AccountingMethodId"))
                LoadProperty(_PromptPaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))

                LoadProperty(_ReferenceNumberRequiredProperty, .GetBoolean("ReferenceNumberRequired"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadPropertyConvert(_WithholdingMethodProperty, .GetInteger("WithholdingMethodId"))
                LoadProperty(_WithholdingRateProperty, .GetDecimal("WithholdingRate"))
                ' The withholding thresholds are stored in the longer-named
                ' WithholdingAmountWithheld properties.
                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))
                LoadProperty(_VoluntaryAmountWithheldUsedProperty, .GetBoolean("VoluntaryUsed"))
                LoadProperty(_VoluntaryAmountWithheldRateProperty, .GetDecimal("VoluntaryRate"))
                LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))

                ' CurrencyId and Id must both be loaded before the rules run, because the currency
                ' rule reads them.
                LoadProperty(_CurrencyIdProperty, .GetInteger("CurrencyId"))
            End With
            ' Runs every rule for this object at load time. A customer with transactions therefore
            ' reaches the list already excluded and carrying its warning.
            ValidationRules.CheckRules()
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' BusinessListBase makes the list editable and tracks changes to each row, so a user's Include
    ''' edits can be detected on the children.
    ''' </summary>
    <Serializable()>
    Public Class CustomerSourceDetailList

        Inherits BusinessListBase(Of CustomerSourceDetailList, CustomerSourceDetail)

#Region " Cache "

#Region " Constructors "

        ''' <summary>
        ''' Each filter string is handed unchanged to AddTableParameter. propertyToChange and
        ''' targetValueToChangeToId are not sent to the procedure; they are passed to every row for
        ''' the currency rule.
        ''' </summary>
        Public Shared Function GetList(ByVal propertyToChange As String _
                                        , ByVal groups As String _
                                        , ByVal industries As String _
                                        , ByVal territories As String _
                                        , ByVal sortCodes As String _
                                        , ByVal priceScales As String _
                                        , ByVal accountingMethods As String _
                                        , ByVal tradingTerms As String _
                                        , ByVal taxStatus As String _
                                        , ByVal analysisCodes As String _
                                        , ByVal salesRepresentatives As String _
                                        , ByVal targetValueToChangeToId As Integer) As CustomerSourceDetailList
            Return DataPortal.FetchChild(Of CustomerSourceDetailList)(propertyToChange _
                                                                      , groups _
                                                                      , industries _
                                                                      , territories _
                                                                      , sortCodes _
                                                                      , priceScales _
                                                                      , accountingMethods _
                                                                      , tradingTerms _
                                                                      , taxStatus _
                                                                      , analysisCodes _
                                                                      , salesRepresentatives _
                                                                      , targetValueToChangeToId)
        End Function

#End Region

#End Region

#Region " Dal "

        Private Sub Child_Fetch(ByVal propertyToChange As String _
                                , ByVal groups As String _
                                , ByVal industries As String _
                                , ByVal territories As String _
                                , ByVal sortCodes As String _
                                , ByVal priceScales As String _
                                , ByVal accountingMethods As String _
                                , ByVal tradingTerms As String _
                                , ByVal taxStatus As String _
                                , ByVal analysisCodes As String _
                                , ByVal salesRepresentatives As String _
                                , ByVal targetValueToChangeToId As Integer)

            ' Suppresses a ListChanged event per added row; it is switched back on once all rows
            ' are loaded.
            Me.RaiseListChangedEvents = False

            ' The Using blocks dispose the command, the connection manager and the reader in
            ' reverse order, even if reading fails.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[CustomerMassUpdateWizard]"

                    ' Ten filters are sent, one per lookup-style field; the withholding method has
                    ' no filter.
                    cmd.Parameters.AddTableParameter("@GroupId", groups)
                    cmd.Parameters.AddTableParameter("@IndustryId", industries)
                    cmd.Parameters.AddTableParameter("@TerritoryId", territories)
                    cmd.Parameters.AddTableParameter("@SortCodeId", sortCodes)
                    cmd.Parameters.AddTableParameter("@PriceScaleId", priceScales)
                    cmd.Parameters.AddTableParameter("@AccountingMethodId", accountingMethods)
                    cmd.Parameters.AddTableParameter("@TradingTermId", tradingTerms)
                    cmd.Parameters.AddTableParameter("@TaxStatusId", taxStatus)
                    cmd.Parameters.AddTableParameter("@AnalysisCodeId", analysisCodes)
                    cmd.Parameters.AddTableParameter("@SalesRepresentativeId", salesRepresentatives)

                    ' ExtendedSafeDataReader supplies the named GetString, GetInteger, GetDecimal
                    ' and GetBoolean calls that CustomerSourceDetail.Child_Fetch relies on.
                    Using dataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' One row per result record, in the order the procedure returns them, with
                        ' no de-duplication here. An empty result gives an empty list.
                        Do While dataReader.Read
                            Me.Add(CustomerSourceDetail.GetObject(propertyToChange, dataReader, targetValueToChangeToId))
                        Loop

                    End Using

                End Using

            End Using

            ' Re-enabled only after the last row, so bound controls see the finished list once.
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
