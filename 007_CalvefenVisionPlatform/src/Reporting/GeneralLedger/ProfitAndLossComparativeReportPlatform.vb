' Holds the filters for the comparative profit and loss report as CSLA managed properties: five
' account segment selections, a zoom level, an include-zero flag, a financial period range and
' currency settings. The constructor seeds defaults and runs the validation rules, and those rules
' keep the period range, the cached currency details, the valuation method and the exchange rate
' consistent as the user edits. CanWriteProperty decides which filters are editable. GetReportData
' sends the segments, zoom level, period range and include-zero flag to the
' [rpt].[ProfitAndLossComparative] stored procedure. GetParameters adds the column headings and a
' flag telling the layout whether to show year-to-date figures.
#Region " Imports "

Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.CommonData.Enums
Imports Calvefen.Vision.Platform.Finance
Imports Csla

#End Region

Namespace Reporting.GeneralLedger
    ''' <summary>
    ''' Implements IFinancialPeriodRange so the shared CommonRules period validators can be attached
    ''' to this object through that interface, and ICurrencyReport so its currency members can be
    ''' reached the same way.
    ''' </summary>
    <Serializable()>
    Public Class ProfitAndLossComparativeReportPlatform

        Inherits ReportingBusinessBase(Of ProfitAndLossComparativeReportPlatform)
        Implements IFinancialPeriodRange, ICurrencyReport

#Region " Business Properties "

        ''' <summary>
        ''' Filled only through the SourceList setter, and carries no ReportParameter attribute.
        ''' </summary>
        Public Property AccountId() As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountId)

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level1, 3,
                        "DECLARE @Output NVARCHAR(255) SELECT " &
                        "@Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        <ReportRequiredSegment(Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level1)>
        Public Property Segment1() As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)

        ''' <summary>
        ''' Editable only when ZoomLevel is 2 or more; CanWriteProperty refuses writes below that.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level2, 4,
                        "DECLARE @Output NVARCHAR(255) SELECT " &
                        "@Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        <ReportRequiredSegment(Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level2)>
        Public Property Segment2() As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)

        ''' <summary>
        ''' Editable only when ZoomLevel is 3 or more.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level3, 5,
                        "DECLARE @Output NVARCHAR(255) SELECT " &
                        "@Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        <ReportRequiredSegment(Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level3)>
        Public Property Segment3() As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)

        ''' <summary>
        ''' Editable only when ZoomLevel is 4 or more.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level4, 6,
                        "DECLARE @Output NVARCHAR(255) SELECT " &
                        "@Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        <ReportRequiredSegment(Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level4)>
        Public Property Segment4() As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)

        ''' <summary>
        ''' Editable only when ZoomLevel is 5 or more, so it is the last segment to open up as the
        ''' zoom deepens.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level5, 7,
                         "DECLARE @Output NVARCHAR(255) SELECT " &
                         "@Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        <ReportRequiredSegment(Platform.GeneralLedger.Segment.SegmentPriorityLevel.Level5)>
        Public Property Segment5() As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountZoomLookUpEdit", ParameterControlCategory.Sorting, 0,
                         "DECLARE @Output NVARCHAR(255) SELECT TOP 1 @Output = SegmentName " &
                         "FROM [gl].[SegmentLevel] WHERE SegmentMask <> '' AND ((SegmentLevelId = {0}) OR (SegmentLevelId < {0})) " &
                         "ORDER BY SegmentLevelId DESC;SELECT @Output")>
        <Required()>
        Public Property ZoomLevel() As Integer
            Get
                Return GetProperty(_ZoomLevelProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ZoomLevelProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ZoomLevelProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ZoomLevel)

        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8, "")>
        Public Property IncludeZero() As Boolean
            Get
                Return GetProperty(_IncludeZeroProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeZeroProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IncludeZeroProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeZero)
#End Region

#Region " Implementations "
        ''' <summary>
        ''' Write-only override that routes the supplied source list into AccountId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                AccountId = value
            End Set
        End Property


        ''' <summary>
        ''' A change runs UpdatePeriodChoice. StartPeriod and EndPeriod can only be written when
        ''' this is Custom.
        ''' </summary>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IFinancialPeriodRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

        Public Property StartPeriod() As Integer Implements IFinancialPeriodRange.StartPeriod
            Get
                Return GetProperty(_StartPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                ' SuppressException makes a write that CanWriteProperty denies, as happens when
                ' PeriodChoice is not Custom, do nothing instead of throwing.
                SetProperty(_StartPeriodProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property
        Private Shared ReadOnly _StartPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartPeriod)

        ''' <summary>
        ''' Registered as a dependency of StartPeriod, so changing it re-runs the period rules
        ''' attached to StartPeriod.
        ''' </summary>
        Public Property EndPeriod() As Integer Implements IFinancialPeriodRange.EndPeriod
            Get
                Return GetProperty(_EndPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_EndPeriodProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property
        Private Shared ReadOnly _EndPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EndPeriod)

        ''' <summary>
        ''' A change runs UpdateCurrencyDetails, and because ValuationMethod depends on it,
        ''' UpdateExchangeRate runs as well.
        ''' </summary>
        Public Property Currency() As Integer Implements ICurrencyReport.Currency
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)

        ''' <summary>
        ''' Loaded lazily: the first read fetches the details for the current Currency, and later
        ''' reads return that cached object until UpdateCurrencyDetails replaces it. Reading it
        ''' before Currency is set would fetch details for currency 0.
        ''' </summary>
        Private ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements ICurrencyReport.CurrencyDetails
            Get
                If Not FieldManager.FieldExists(_CurrencyDetailsProperty) Then
                    LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(Currency))
                End If
                Return (GetProperty(_CurrencyDetailsProperty))
            End Get
        End Property
        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.CurrencyDetails)

        ''' <summary>
        ''' Writable only for a non-base currency. UpdateCurrencyDetails forces it back to Average
        ''' when a base currency is chosen.
        ''' </summary>
        Public Property ValuationMethod() As CurrencyValuationMethod Implements ICurrencyReport.ValuationMethod
            Get
                Return GetProperty(_ValuationMethodProperty)
            End Get
            Set(ByVal value As CurrencyValuationMethod)
                SetProperty(_ValuationMethodProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ValuationMethodProperty As PropertyInfo(Of CurrencyValuationMethod) = RegisterProperty(Of CurrencyValuationMethod)(Function(c) c.ValuationMethod)

        ''' <summary>
        ''' Writable only when ValuationMethod is CustomExchangeRate. For Average, Buy and Sell,
        ''' UpdateExchangeRate overwrites it from the currency details.
        ''' </summary>
        Public Property ExchangeRate() As Decimal Implements ICurrencyReport.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Hands the fixed report title and the caller's template name to the base GetObject.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As ProfitAndLossComparativeReportPlatform

            Return GetObject("Profit & Loss Comparative Statement", defaultTemplate)

        End Function

        ''' <summary>
        ''' LoadProperty sets values without running rules, so the order here matters: Currency must
        ''' be loaded before ExchangeRate reads CurrencyDetails, because that lazy getter looks up
        ''' the details by Currency.
        ''' </summary>
        Public Sub New()

            LoadProperty(_Segment1Property, "-2")
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_IncludeZeroProperty, False)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' Defaults the zoom to the first entry of the zoom lookup list.
            LoadProperty(_ZoomLevelProperty, AccountZoomLookupInfoList.GetList.FirstOrDefault.Id)
            LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetBaseCurrency.Id)
            LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            LoadProperty(_ExchangeRateProperty, CurrencyDetails.AverageRate)

            ' Runs UpdatePeriodChoice for the default CurrentPeriod choice. That rule passes the
            ' choice to CommonRules.FinancialPeriodAndDateChoiceChange and then re-validates
            ' StartPeriod. The full check that follows records the broken-rule state for every
            ' property.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()

        End Sub

        ''' <summary>
        ''' The connection manager and the command are disposed by the Using blocks when the method
        ''' returns, so the DataSet must be fully loaded before returning.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = Core.Data.ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[ProfitAndLossComparative]")

                    ' Each segment filter string goes through the AddTableParameter extension, not
                    ' as a scalar value.
                    command.Parameters.AddTableParameter("@Segment1", Segment1)
                    command.Parameters.AddTableParameter("@Segment2", Segment2)
                    command.Parameters.AddTableParameter("@Segment3", Segment3)
                    command.Parameters.AddTableParameter("@Segment4", Segment4)
                    command.Parameters.AddTableParameter("@Segment5", Segment5)

                    command.Parameters.AddWithValue("@SegmentLevel", ZoomLevel)
                    command.Parameters.AddWithValue("@StartPeriodId", StartPeriod)
                    command.Parameters.AddWithValue("@EndPeriodId", EndPeriod)
                    command.Parameters.AddWithValue("@IncludeZero", IncludeZero)

                    ' The names Company and ProfitAndLossComparative are handed to LoadDataSet for
                    ' the procedure's result sets.
                    Return LoadDataSet(command, {"Company", "ProfitAndLossComparative"})
                End Using
            End Using

        End Function

        ''' <summary>
        ''' Starts from the base class parameters and adds MtdHeading, YtdHeading and IncludeYTD.
        ''' The small dictionary holding the two period ids is shared by all three scalar queries.
        ''' </summary>
        Public Overrides Function GetParameters() As Dictionary(Of String, Object)

            Dim parameters As New Dictionary(Of String, Object)

            'Load Existing Params
            parameters = MyBase.GetParameters()

            Dim parameter As New Dictionary(Of String, Object)
            parameter.Add("@StartPeriodId", StartPeriod)
            parameter.Add("@EndPeriodId", EndPeriod)

            Dim mtdheadingStartPeriod As String
            Dim mtdheadingEndPeriod As String
            ' Builds the heading text as the period Description, a space, and the year. The year
            ' comes from the start period's StartDate here and from the end period's EndDate in
            ' the next query.
            mtdheadingStartPeriod = Core.Data.ScalarCommand.Execute(Of String)(String.Format("Select {0} + ' ' + LTRIM(str(Year({1}))) FROM {2} WHERE ({3} = @StartPeriodId)", "Description", "StartDate", "[gl].[Period]", "PeriodId"), parameter)
            mtdheadingEndPeriod = Core.Data.ScalarCommand.Execute(Of String)(String.Format("Select {0} + ' ' + LTRIM(str(Year({1}))) FROM {2} WHERE ({3} = @EndPeriodId)", "Description", "EndDate", "[gl].[Period]", "PeriodId"), parameter)

            ' When both periods give the same text, that single text is the heading; otherwise the
            ' two are joined, so texts A and B give "A - B".
            parameters.Add("MtdHeading", If(mtdheadingStartPeriod.Equals(mtdheadingEndPeriod), mtdheadingStartPeriod, String.Format("{0} - {1}", mtdheadingStartPeriod, mtdheadingEndPeriod)))
            parameters.Add("YtdHeading", "Year to Date")

            Dim sqlStatement As String
            ' The self-join keeps the start period's row only when the end period shares its
            ' YearId, so a range that spans two financial years matches no row.
            sqlStatement = String.Format("SELECT P1.{0} FROM {1} P1 LEFT OUTER JOIN {1} P2 On P1.{0} = P2.{0} " &
                                         "WHERE P1.{2} = @StartPeriodId AND P2.{2} = @EndPeriodId",
                                         "YearId", "[gl].[Period]", "PeriodId")

            ' IncludeYTD is True only when a shared year id is returned and it is greater than
            ' zero.
            Dim includeYtd As Boolean = Core.Data.ScalarCommand.Execute(Of Integer)(sqlStatement, parameter) > 0
            parameters.Add("IncludeYTD", includeYtd)

            Return parameters

        End Function

        ''' <summary>
        ''' Once the object has been serialized, every property is writable. Otherwise the cases
        ''' below veto specific properties. A case that does not return falls through to the base
        ''' authorization check, while ValuationMethod and ExchangeRate return their own answer
        ''' without that check. For example, with ZoomLevel 3, Segment2 and Segment3 reach the base
        ''' check, while Segment4 and Segment5 are refused.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If IsSerialized Then
                Return True
            Else
                Select Case propertyName
                    Case _StartPeriodProperty.Name
                        If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                            Return False
                        End If
                    Case _EndPeriodProperty.Name
                        If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                            Return False
                        End If
                    Case _Segment2Property.Name
                        If ZoomLevel < 2 Then
                            Return False
                        End If
                    Case _Segment3Property.Name
                        If ZoomLevel < 3 Then
                            Return False
                        End If
                    Case _Segment4Property.Name
                        If ZoomLevel < 4 Then
                            Return False
                        End If
                    Case _Segment5Property.Name
                        If ZoomLevel < 5 Then
                            Return False
                        End If
                    Case _ValuationMethodProperty.Name
                        Return Not CurrencyDetails.IsBaseCurrency
                    Case _ExchangeRateProperty.Name
                        Return ValuationMethod = CurrencyValuationMethod.CustomExchangeRate
                End Select
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Both period validators are attached to StartPeriod only; EndPeriod reaches them through
        ''' the dependency added below.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            'Financial Period Range Rules
            With ValidationRules
                .AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriod, _StartPeriodProperty)
                .AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriodRange, _StartPeriodProperty)

                .AddRule(Of ProfitAndLossComparativeReportPlatform)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
                .AddDependentProperty(_EndPeriodProperty, _StartPeriodProperty)

                .AddRule(Of ProfitAndLossComparativeReportPlatform)(AddressOf UpdateCurrencyDetails, _CurrencyProperty)
                .AddRule(Of ProfitAndLossComparativeReportPlatform)(AddressOf UpdateExchangeRate, _ValuationMethodProperty)
                ' Makes a Currency change re-run the ValuationMethod rule, so the exchange rate is
                ' refreshed for the new currency.
                .AddDependentProperty(_CurrencyProperty, _ValuationMethodProperty)
            End With

        End Sub

        ''' <summary>
        ''' BypassPropertyChecks lets CommonRules change the period properties without the write
        ''' checks or rule cascades those setters would otherwise trigger. StartPeriod is then
        ''' validated explicitly so the new range gets a rule result. The rule's outcome is whatever
        ''' the CommonRules call returned.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As ProfitAndLossComparativeReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Using target.BypassPropertyChecks
                Dim value = CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
                target.ValidationRules.CheckRules(_StartPeriodProperty)
                Return value
            End Using

        End Function

        ''' <summary>
        ''' Replaces the cached details for the newly chosen currency, then resets ValuationMethod
        ''' to Average for a base currency using LoadProperty, which runs no rules. The rule never
        ''' reports a broken state.
        ''' </summary>
        Private Shared Function UpdateCurrencyDetails(ByVal target As ProfitAndLossComparativeReportPlatform, e As Csla.Validation.RuleArgs) As Boolean

            target.LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(target.Currency))
            If target.CurrencyDetails.IsBaseCurrency Then
                target.LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            End If
            Return True

        End Function

        ''' <summary>
        ''' Maps the valuation method to the matching rate in the cached currency details; for
        ''' example, Buy loads BuyRate. Any other method, including CustomExchangeRate, returns
        ''' early and keeps the rate the user entered. The rate is stored with LoadProperty, so no
        ''' further rules fire.
        ''' </summary>
        Private Shared Function UpdateExchangeRate(ByVal target As ProfitAndLossComparativeReportPlatform, e As Csla.Validation.RuleArgs) As Boolean

            'Are we just storing the selection
            Dim exchangeRate As Decimal
            If target.ValuationMethod = CurrencyValuationMethod.Average Then
                exchangeRate = target.CurrencyDetails.AverageRate
            ElseIf target.ValuationMethod = CurrencyValuationMethod.Buy Then
                exchangeRate = target.CurrencyDetails.BuyRate
            ElseIf target.ValuationMethod = CurrencyValuationMethod.Sell Then
                exchangeRate = target.CurrencyDetails.SellRate
            Else
                Return True
            End If

            target.LoadProperty(_ExchangeRateProperty, exchangeRate)
            Return True

        End Function

#End Region

    End Class

End Namespace
