' Profit and loss report parameters held as CSLA managed properties: five account segment filters,
' a zoom level, a financial period range, a zero-row switch and currency settings. The constructor
' seeds the defaults and runs the rules. The business rules keep the period range, currency
' details and exchange rate in step as properties change, and CanWriteProperty locks a field until
' the setting that controls it allows editing. GetReportData sends the filters to the
' ProfitAndLoss stored procedure, while GetParameters builds the headings and the year-to-date
' switch for the layout.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.GeneralLedger

    <Serializable()>
    Public Class ProfitAndLossReportPlatform
        Inherits ReportingBusinessBase(Of ProfitAndLossReportPlatform)
        Implements IFinancialPeriodRange
        Implements ICurrencyReport

#Region "Properties"

        ''' <summary>
        ''' AccountId carries no ReportParameter attribute, unlike the segment and zoom properties;
        ''' its value arrives through SourceList.
        ''' </summary>
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountId)
        Public Property AccountId As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)
        ''' <summary>
        ''' The ReportParameter names the control type, the Filtering category, the segment level
        ''' and a position number (3 here, 4 to 7 for the later segments), plus a SQL template whose
        ''' {0} takes the selected segment ids and returns their SegmentCode values joined with
        ''' commas.
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level1)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level1, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment1 As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)
        ''' <summary>
        ''' CanWriteProperty refuses writes to Segment2 until ZoomLevel is at least 2, and the same
        ''' holds for Segment3 to Segment5 with thresholds 3 to 5. Segment1 is never locked this
        ''' way.
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level2)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level2, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment2 As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level3)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level3, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment3 As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level4)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level4, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment4 As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level5)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level5, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment5 As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property

        Private Shared ReadOnly _ZoomLevelProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ZoomLevel)
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountZoomLookUpEdit", ParameterControlCategory.Sorting, 0, "DECLARE @Output NVARCHAR(255) SELECT TOP 1 @Output = SegmentName FROM [gl].[SegmentLevel] WHERE SegmentMask <> '' AND ((SegmentLevelId = {0}) OR (SegmentLevelId < {0})) ORDER BY SegmentLevelId DESC;SELECT @Output")>
        Public Property ZoomLevel As Integer
            Get
                Return GetProperty(_ZoomLevelProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ZoomLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeZeroProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeZero)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8)>
        Public Property IncludeZero As Boolean
            Get
                Return GetProperty(_IncludeZeroProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeZeroProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' This is a write-only hook for the base class: a source list handed to the report is
        ''' stored in AccountId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                AccountId = value
            End Set
        End Property

        ''' <summary>
        ''' The period choice drives the range. UpdatePeriodChoice runs when it changes, and only
        ''' the Custom choice lets StartPeriod and EndPeriod be written directly.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IFinancialPeriodRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartPeriod)
        Public Property StartPeriod As Integer Implements IFinancialPeriodRange.StartPeriod
            Get
                Return GetProperty(_StartPeriodProperty)
            End Get
            Set(value As Integer)
                ' With SuppressException, a write that CanWriteProperty refuses is dropped
                ' silently instead of raising a security exception. This happens whenever
                ' PeriodChoice is not Custom.
                SetProperty(_StartPeriodProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        Private Shared ReadOnly _EndPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EndPeriod)
        Public Property EndPeriod As Integer Implements IFinancialPeriodRange.EndPeriod
            Get
                Return GetProperty(_EndPeriodProperty)
            End Get
            Set(value As Integer)
                SetProperty(_EndPeriodProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property


#Region "Currency"

        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
        Public Property Currency As Integer Implements ICurrencyReport.Currency
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.CurrencyDetails)
        ''' <summary>
        ''' The details are loaded lazily: the first read fetches them for the current Currency and
        ''' caches them in the field manager. After that, only UpdateCurrencyDetails refreshes them
        ''' when Currency changes.
        ''' </summary>
        Public ReadOnly Property CurrencyDetails As CurrencyDetailInfo Implements ICurrencyReport.CurrencyDetails
            Get
                If Not FieldManager.FieldExists(_CurrencyDetailsProperty) _
                    Then LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(Currency))
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ValuationMethodProperty As PropertyInfo(Of CurrencyValuationMethod) = RegisterProperty(Of CurrencyValuationMethod)(Function(c) c.ValuationMethod)
        Public Property ValuationMethod As CurrencyValuationMethod Implements ICurrencyReport.ValuationMethod
            Get
                Return GetProperty(_ValuationMethodProperty)
            End Get
            Set(value As CurrencyValuationMethod)
                SetProperty(_ValuationMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
        ''' <summary>
        ''' When ValuationMethod is Average, Buy or Sell, UpdateExchangeRate overwrites this with
        ''' the matching rate from CurrencyDetails. Only CustomExchangeRate leaves the rate as
        ''' typed, and that is also the only case in which CanWriteProperty allows writing it.
        ''' </summary>
        Public Property ExchangeRate As Decimal Implements ICurrencyReport.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region "Initialisation"

        ''' <summary>
        ''' This factory passes the fixed title "Profit &amp; Loss Statement" and the caller's
        ''' template to the base GetObject.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As ProfitAndLossReportPlatform
            Return GetObject("Profit & Loss Statement", defaultTemplate)
        End Function

        ''' <summary>
        ''' LoadProperty sets values without running rules or authorization, so the order matters
        ''' here. Currency must be loaded before ExchangeRate, because reading CurrencyDetails
        ''' lazily fetches details for whatever Currency holds at that moment.
        ''' </summary>
        Public Sub New()
            ' Initialization default values.  
            LoadProperty(_Segment1Property, "-2")
            ' All five segment filters start as the same string "-2".
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_IncludeZeroProperty, False)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' This takes the first zoom lookup entry's Id, so the list must hold at least one
            ' entry. On an empty list FirstOrDefault yields Nothing, and reading Id then throws.
            LoadProperty(_ZoomLevelProperty, AccountZoomLookupInfoList.GetList().FirstOrDefault.Id)
            LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetBaseCurrency.Id)
            LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            LoadProperty(_ExchangeRateProperty, CurrencyDetails.AverageRate)
            ' Checking the PeriodChoice rules first runs UpdatePeriodChoice for the CurrentPeriod
            ' choice before the full pass below. That rule rechecks StartPeriod itself.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' This opens a Platform company connection and builds the [rpt].[ProfitAndLoss] report
        ''' command. It returns the loaded DataSet, and both the command and the connection manager
        ''' are disposed on the way out.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using managerCn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(managerCn.Connection, "[rpt].[ProfitAndLoss]")
                    ' Each segment is sent whatever the zoom level, so a locked segment still
                    ' passes its current value, such as the "-2" default.
                    cmd.Parameters.AddTableParameter("@Segment1", Segment1)
                    cmd.Parameters.AddTableParameter("@Segment2", Segment2)
                    cmd.Parameters.AddTableParameter("@Segment3", Segment3)
                    cmd.Parameters.AddTableParameter("@Segment4", Segment4)
                    cmd.Parameters.AddTableParameter("@Segment5", Segment5)
                    cmd.Parameters.AddWithValue("@SegmentLevel", ZoomLevel)

                    cmd.Parameters.AddWithValue("@StartPeriodId", StartPeriod)
                    cmd.Parameters.AddWithValue("@EndPeriodId", EndPeriod)
                    cmd.Parameters.AddWithValue("@IncludeZero", IncludeZero)

                    ' The two names label the tables of the returned DataSet.
                    Return LoadDataSet(cmd, New String() {"Company", "ProfitAndLoss"})
                End Using
            End Using

        End Function

        ''' <summary>
        ''' This starts from the base parameters and adds MtdHeading, YtdHeading and IncludeYTD,
        ''' using two scalar lookups on [gl].[Period] and one parameterised query.
        ''' </summary>
        Public Overrides Function GetParameters() As Dictionary(Of String, Object)
            Dim parameters = New Dictionary(Of String, Object)
            parameters = MyBase.GetParameters()
            Dim periodList As New Dictionary(Of String, Object)
            periodList.Add("@StartPeriodId", StartPeriod)
            periodList.Add("@EndPeriodId", EndPeriod)
            ' The text is the period Description, a space, and the year of the period's StartDate.
            ' The end lookup below uses the year of EndDate instead.
            Dim cmd As String = String.Format("Select {0} + ' ' + LTRIM(str(Year({1}))) FROM {2} WHERE ({3} = {4})", "Description", "StartDate", "[gl].[Period]", "PeriodId", StartPeriod)
            Dim startDescr = ScalarCommand.Execute(Of String)(cmd)
            Dim endDescr = ScalarCommand.Execute(Of String)(String.Format("Select {0} + ' ' + LTRIM(str(Year({1}))) FROM {2} WHERE ({3} = {4})", "Description", "EndDate", "[gl].[Period]", "PeriodId", EndPeriod))
            ' When both lookups return the same text, the heading shows it once, so a
            ' single-period range gives just that period's text. Otherwise it reads "start - end".
            parameters.Add("MtdHeading", If((startDescr).Equals(endDescr), startDescr, startDescr & " - " & endDescr))
            parameters.Add("YtdHeading", "Year to Date")
            ' This joins the start period row to the end period row on YearId. The WHERE clause on
            ' P2 keeps a row only when the end period shares the start period's year, and the
            ' result is then that YearId.
            Dim IncludeYTDQuery = String.Format("SELECT P1.{0} FROM {1} P1 LEFT OUTER JOIN {1} P2 On P1.{0} = P2.{0} WHERE P1.{2} = @StartPeriodId AND P2.{2} = @EndPeriodId", "YearId", "[gl].[Period]", "PeriodId")
            Dim IncludeYTDRes = ScalarCommand.Execute(Of Integer)(IncludeYTDQuery, periodList)
            ' IncludeYTD is True only when the lookup yields a YearId greater than zero. A range
            ' that crosses years gives False.
            parameters.Add("IncludeYTD", (IncludeYTDRes > 0))
            Return parameters
        End Function

#End Region

#Region "Authorization Rules"

        ''' <summary>
        ''' When IsSerialized is set, every property is writable. Cases that pass their test still
        ''' fall through to the base check. ValuationMethod and ExchangeRate return directly and
        ''' skip the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If IsSerialized Then Return True
            Select Case propertyName
                Case _StartPeriodProperty.Name
                    If Not (PeriodChoice = FinancialPeriodAndDateChoice.Custom) Then Return False
                Case _EndPeriodProperty.Name
                    If Not (PeriodChoice = FinancialPeriodAndDateChoice.Custom) Then Return False
                Case _Segment2Property.Name
                    If Not (ZoomLevel >= 2) Then Return False
                Case _Segment3Property.Name
                    If Not (ZoomLevel >= 3) Then Return False
                Case _Segment4Property.Name
                    If Not (ZoomLevel >= 4) Then Return False
                Case _Segment5Property.Name
                    If Not (ZoomLevel >= 5) Then Return False
                ' Only a non-base currency may pick a valuation method. For the base currency,
                ' UpdateCurrencyDetails also forces the method to Average.
                Case _ValuationMethodProperty.Name
                    Return (Not CurrencyDetails.IsBaseCurrency)
                Case _ExchangeRateProperty.Name
                    Return (ValuationMethod = CurrencyValuationMethod.CustomExchangeRate)
            End Select
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region "Business Rules"

        ''' <summary>
        ''' Both period rules are attached to StartPeriod, and EndPeriod is declared as a trigger
        ''' for them, so changing either period reruns the single-period and range checks. Changing
        ''' Currency reruns the ValuationMethod rules through the second dependency, so the exchange
        ''' rate is recomputed for the new currency.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With ValidationRules
                .AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriod, _StartPeriodProperty)
                .AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriodRange, _StartPeriodProperty)

                .AddRule(Of ProfitAndLossReportPlatform)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
                .AddDependentProperty(_EndPeriodProperty, _StartPeriodProperty)

                .AddRule(Of ProfitAndLossReportPlatform)(AddressOf UpdateCurrencyDetails, _CurrencyProperty)
                .AddRule(Of ProfitAndLossReportPlatform)(AddressOf UpdateExchangeRate, _ValuationMethodProperty)
                .AddDependentProperty(_CurrencyProperty, _ValuationMethodProperty)
            End With
        End Sub

        ''' <summary>
        ''' BypassPropertyChecks lets whatever the shared period-choice logic writes to this object
        ''' skip the authorization in CanWriteProperty and its rule checks. StartPeriod is therefore
        ''' revalidated explicitly before the result is returned.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As ProfitAndLossReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Dim result = CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
                target.ValidationRules.CheckRules(_StartPeriodProperty)
                Return result
            End Using
        End Function

        ''' <summary>
        ''' This replaces the cached details with those for the new Currency and resets the method
        ''' to Average when it is the base currency. LoadProperty does not fire the ValuationMethod
        ''' rule, so the rate is refreshed through the Currency-to-ValuationMethod dependency. It
        ''' always returns True.
        ''' </summary>
        Private Shared Function UpdateCurrencyDetails(target As ProfitAndLossReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            target.LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(target.Currency))
            If target.CurrencyDetails.IsBaseCurrency Then target.LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            Return True
        End Function

        ''' <summary>
        ''' This picks the rate that matches the method; for example, Buy loads
        ''' CurrencyDetails.BuyRate. Any other method, such as CustomExchangeRate, returns without
        ''' touching the rate, so a typed value survives. It always returns True.
        ''' </summary>
        Private Shared Function UpdateExchangeRate(target As ProfitAndLossReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            Dim rate As Decimal = 0
            Select Case target.ValuationMethod
                Case CurrencyValuationMethod.Average
                    rate = target.CurrencyDetails.AverageRate
                Case CurrencyValuationMethod.Buy
                    rate = target.CurrencyDetails.BuyRate
                Case CurrencyValuationMethod.Sell
                    rate = target.CurrencyDetails.SellRate
                Case Else
                    Return True
            End Select
            target.LoadProperty(_ExchangeRateProperty, rate)
            Return True
        End Function

#End Region

    End Class
End Namespace
