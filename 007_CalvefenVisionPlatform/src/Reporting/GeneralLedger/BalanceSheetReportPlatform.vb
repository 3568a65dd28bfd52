' Holds the user's choices for a balance sheet report and turns them into a report run. These
' choices are segment lists, zoom level, period, the zero-balance flag and currency settings. The
' constructor loads defaults and then runs the validation rules. GetReportData passes the filter
' values to the [rpt].[BalanceSheet] stored procedure, and GetParameters adds period-name headings
' looked up from [gl].[Period]. The rules chain Currency to CurrencyDetails, then ValuationMethod,
' then ExchangeRate. CanWriteProperty decides which fields are editable from the current values of
' PeriodChoice, ZoomLevel, the currency and the valuation method.
Imports Csla
Imports Csla.Validation
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports System.ComponentModel.DataAnnotations
Imports System.Reflection
Imports Calvefen.Vision.Platform.Common
Imports System.Linq
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient

Namespace Reporting.GeneralLedger

    ''' <summary>
    ''' Serializable as CSLA business objects must be; while IsSerialized is set, CanWriteProperty
    ''' lets every property be written so state can be restored.
    ''' </summary>
    <Serializable()>
    Public Class BalanceSheetReportPlatform
        Inherits ReportingBusinessBase(Of BalanceSheetReportPlatform)
        Implements Platform.Validation.IFinancialPeriod, Core.ICurrencyReport

#Region " Business Methods "


        ''' <summary>
        ''' Gets or Sets Account Id
        ''' </summary>
        Public Property AccountId() As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Filled through the SourceList setter; the "AccountId" name is the key used by
        ''' GetProperty and SetProperty.
        ''' </summary>
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("AccountId", "AccountId"))

        ''' <summary>
        ''' Gets or Sets ZoomLevel
        ''' </summary>
        <Platform.Validation.Required(), _
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountZoomLookUpEdit", _
             ParameterControlCategory.Sorting, _
             0, _
             "DECLARE @Output NVARCHAR(255) " & _
                 "SELECT TOP 1 @Output = SegmentName " & _
                 "FROM [gl].[SegmentLevel] " & _
                 "WHERE SegmentMask <> '' " & _
                 "AND ((SegmentLevelId = {0}) OR (SegmentLevelId < {0})) " & _
                 "ORDER BY SegmentLevelId DESC;" & _
                 "SELECT @Output")> _
        Public Property ZoomLevel() As Integer
            Get
                Return GetProperty(_ZoomLevelProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ZoomLevelProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ZoomLevelProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("ZoomLevel", "ZoomLevel"))

        ''' <summary>
        ''' Gets or Sets PeriodChoice
        ''' </summary>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IFinancialPeriod.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(New PropertyInfo(Of FinancialPeriodAndDateChoice)("PeriodChoice", "Period Choice"))

        ''' <summary>
        ''' Gets or Sets Period
        ''' </summary>
        Public Property Period() As Integer Implements IFinancialPeriod.Period
            Get
                Return GetProperty(_PeriodProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PeriodProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Period", "Period"))

        ''' <summary>
        ''' Gets or Sets Segment List 1
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level1), _
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", _
                         ParameterControlCategory.Filtering, _
                         Segment.SegmentPriorityLevel.Level1, _
                         2, _
                         "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment1() As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property
        ''' <summary>
        ''' The display query puts this value inside IN ({0}), so it holds a comma-separated list of
        ''' SegmentId values; it starts at the "-2" loaded in the constructor. Unlike Segment2 to
        ''' Segment5, CanWriteProperty never ties it to ZoomLevel.
        ''' </summary>
        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Segment1", "Segment1"))

        ''' <summary>
        ''' Gets or Sets Segment List 2
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level2), _
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", _
                         ParameterControlCategory.Filtering, _
                         Segment.SegmentPriorityLevel.Level2, _
                         3, _
                         "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment2() As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Segment2", "Segment2"))

        ''' <summary>
        ''' Gets or Sets Segment List 3
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level3), _
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", _
                         ParameterControlCategory.Filtering, _
                         Segment.SegmentPriorityLevel.Level3, _
                         4, _
                         "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment3() As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Segment3", "Segment3"))

        ''' <summary>
        ''' Gets or Sets Segment List 4
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level4), _
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", _
                         ParameterControlCategory.Filtering, _
                         Segment.SegmentPriorityLevel.Level4, _
                         5, _
                         "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment4() As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Segment4", "Segment4"))

        ''' <summary>
        ''' Gets or Sets Segment List 5
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level5), _
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", _
                         ParameterControlCategory.Filtering, _
                         Segment.SegmentPriorityLevel.Level5, _
                         6, _
                         "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment5() As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Segment5", "Segment5"))

        ''' <summary>
        ''' Gets or Sets Include Zero Balanced Accounts
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7, "")> _
        Public Property IncludeZero() As Boolean
            Get
                Return GetProperty(_IncludeZeroProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeZeroProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IncludeZeroProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IncludeZero", "IncludeZero", False))

        ''' <summary>
        ''' Write-only hook from the base class; whatever source list it receives is stored as
        ''' AccountId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                AccountId = value
            End Set
        End Property


#Region " Currency "

        ''' <summary>
        ''' Gets or Sets Currency
        ''' </summary>
        Public Property Currency() As Integer Implements Core.ICurrencyReport.Currency
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Stores a currency Id; checking rules on it reloads CurrencyDetails and, through the
        ''' dependent property, recomputes ExchangeRate.
        ''' </summary>
        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Currency)

        ''' <summary>
        ''' Gets Currency Details
        ''' </summary>
        Private ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements Core.ICurrencyReport.CurrencyDetails
            Get
                ' Loaded lazily on first read for whatever Currency holds at that moment; later
                ' reads return the cached object until UpdateCurrencyDetails replaces it.
                If Not Me.FieldManager.FieldExists(_CurrencyDetailsProperty) Then
                    LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(Me.Currency))
                End If
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(x) x.CurrencyDetails)

        ''' <summary>
        ''' Gets or Sets the Valuation Method
        ''' </summary>
        Public Property ValuationMethod() As CurrencyValuationMethod Implements Core.ICurrencyReport.ValuationMethod
            Get
                Return GetProperty(_ValuationMethodProperty)
            End Get
            Set(ByVal value As CurrencyValuationMethod)
                SetProperty(_ValuationMethodProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Forced back to Average by UpdateCurrencyDetails whenever the chosen currency is the base
        ''' currency, and editable only otherwise.
        ''' </summary>
        Private Shared ReadOnly _ValuationMethodProperty As PropertyInfo(Of CurrencyValuationMethod) = RegisterProperty(Of CurrencyValuationMethod)(Function(x) x.ValuationMethod)

        ''' <summary>
        ''' Gets or Sets the Exchange Rate
        ''' </summary>
        Public Property ExchangeRate() As Decimal Implements Core.ICurrencyReport.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Overwritten by UpdateExchangeRate for Average, Buy and Sell; it keeps a typed value only
        ''' under CustomExchangeRate, the one method that makes it writable.
        ''' </summary>
        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.ExchangeRate)

#End Region


#End Region


#Region " Factory Methods "

        ''' <summary>
        ''' Creates the report through the base GetObject with the "Balance Sheet" title and the
        ''' given template name.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As BalanceSheetReportPlatform
            Return GetObject("Balance Sheet", defaultTemplate)
        End Function

        ''' <summary>
        ''' LoadProperty skips rule checks and write permission, so the constructor sets every
        ''' default quietly and then runs the rules itself at the end.
        ''' </summary>
        Public Sub New()
            ' Initialise Default Values
            LoadProperty(_Segment1Property, "-2")
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_IncludeZeroProperty, False)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' Defaults the zoom to the first lookup entry; an empty list makes FirstOrDefault
            ' return Nothing and reading Id then fails.
            LoadProperty(_ZoomLevelProperty, AccountZoomLookupInfoList.GetList.FirstOrDefault.Id)
            LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetBaseCurrency.Id)
            LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            ' Must come after the Currency default, because this first read of CurrencyDetails
            ' loads the details for the base currency and its AverageRate.
            LoadProperty(_ExchangeRateProperty, CurrencyDetails.AverageRate)

            ' The PeriodChoice rules run on their own first, before the full pass that also
            ' validates Period.
            ValidationRules.CheckRules(_PeriodChoiceProperty)

            ValidationRules.CheckRules()
        End Sub

#End Region


#Region " Data Methods "

        ''' <summary>
        ''' Opens a platform company connection and runs the report procedure on it. Both Using
        ''' blocks dispose the command and then the connection once LoadDataSet returns. The result
        ''' tables are named "Company" and "BalanceSheet".
        ''' </summary>
        Public Overrides Function GetReportData() As System.Data.DataSet

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[BalanceSheet]")

                    ' Segment lists go through the AddTableParameter extension instead of
                    ' AddWithValue, unlike the scalar values below.
                    cmd.Parameters.AddTableParameter("@Segment1", Segment1)
                    cmd.Parameters.AddTableParameter("@Segment2", Segment2)
                    cmd.Parameters.AddTableParameter("@Segment3", Segment3)
                    cmd.Parameters.AddTableParameter("@Segment4", Segment4)
                    cmd.Parameters.AddTableParameter("@Segment5", Segment5)
                    cmd.Parameters.AddWithValue("@SegmentLevel", ZoomLevel)
                    ' The chosen Period is sent as the end period, so the procedure receives one
                    ' bound period and no start period.
                    cmd.Parameters.AddWithValue("@EndPeriodId", Period)
                    cmd.Parameters.AddWithValue("@IncludeZero", IncludeZero)

                    Return LoadDataSet(cmd, "Company", "BalanceSheet")

                End Using
            End Using

        End Function

        ''' <summary>
        ''' Builds on the base dictionary and returns it. Dictionary.Add throws if the base already
        ''' holds one of these keys. For example, with Period 12, MtdHeading is the name of period
        ''' 12 and YtdHeading the name of period 11.
        ''' </summary>
        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)
            Dim params As New Dictionary(Of String, Object)
            Dim baseParams As Dictionary(Of String, Object) = MyBase.GetParameters

            baseParams.Add("MtdHeading", GetPeriodName(Me.Period))
            ' Uses Period - 1 with no range check; for the lowest period id it looks up an id that
            ' may have no row in [gl].[Period].
            baseParams.Add("YtdHeading", GetPeriodName(Me.Period - 1))
            baseParams.Add("MTDHeadingThisMonthLastYr", "This time Last year")

            Return baseParams

        End Function

        ''' <summary>
        ''' Runs a one-value query that joins the period Description and the year of its EndDate
        ''' with a space. T-SQL STR right-pads numbers to ten characters, so the year comes out with
        ''' leading spaces.
        ''' </summary>
        Private Function GetPeriodName(ByVal periodNo As Integer) As String
            Dim params As New Dictionary(Of String, Object)
            params.Add("@PeriodId", periodNo)
            Return Core.Data.ScalarCommand.Execute(Of String)(String.Format("Select {0} + ' ' + str(Year({1})) FROM {2} WHERE ({3} = @PeriodId) ", "Description", "EndDate", "[gl].[Period]", "PeriodId"), params)
        End Function


#End Region


#Region " Field Security Methods "

        ''' <summary>
        ''' Field-level gate used by CSLA when setting properties. Period needs a Custom
        ''' PeriodChoice, and Segment2 to Segment5 need a ZoomLevel at least equal to their number.
        ''' For example, ZoomLevel 3 opens Segment2 and Segment3 but not Segment4 or Segment5. The
        ''' two currency cases answer without consulting the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If Me.IsSerialized Then Return True
            Select Case propertyName
                Case _PeriodProperty.Name : Return (Me.PeriodChoice = FinancialPeriodAndDateChoice.Custom) AndAlso MyBase.CanWriteProperty(propertyName)
                Case _Segment2Property.Name : Return Me.ZoomLevel >= 2 AndAlso MyBase.CanWriteProperty(propertyName)
                Case _Segment3Property.Name : Return Me.ZoomLevel >= 3 AndAlso MyBase.CanWriteProperty(propertyName)
                Case _Segment4Property.Name : Return Me.ZoomLevel >= 4 AndAlso MyBase.CanWriteProperty(propertyName)
                Case _Segment5Property.Name : Return Me.ZoomLevel >= 5 AndAlso MyBase.CanWriteProperty(propertyName)
                ' Reading CurrencyDetails here can itself trigger the lazy load for the current
                ' Currency.
                Case _ValuationMethodProperty.Name : Return Not Me.CurrencyDetails.IsBaseCurrency
                Case _ExchangeRateProperty.Name : Return Me.ValuationMethod = CurrencyValuationMethod.CustomExchangeRate
                Case Else : Return MyBase.CanWriteProperty(propertyName)
            End Select

        End Function

#End Region


#Region " Validation Rules "

        ''' <summary>
        ''' The base rules are registered first, then this report's period, currency and
        ''' exchange-rate rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With Me.ValidationRules

                ' Registered against the IFinancialPeriod interface, so the shared rule sees only
                ' the Period and PeriodChoice members.
                .AddRule(Of Platform.Validation.IFinancialPeriod)(AddressOf Platform.Validation.CommonRules.ValidFinancialPeriod, _PeriodProperty)

                ' Runs whenever PeriodChoice is checked, including the explicit check in the
                ' constructor.
                .AddRule(Of BalanceSheetReportPlatform)(AddressOf BalanceSheetReportPlatform.UpdatePeriodChoice, _PeriodChoiceProperty)

                .AddRule(Of BalanceSheetReportPlatform)(AddressOf BalanceSheetReportPlatform.UpdateCurrencyDetails, _CurrencyProperty)
                ' Bound to ValuationMethod, so it runs when the method changes and, through the
                ' dependency below, after every Currency change.
                .AddRule(Of BalanceSheetReportPlatform)(AddressOf BalanceSheetReportPlatform.UpdateExchangeRate, _ValuationMethodProperty)

                ' Update Currency Details (+DB Lookup) when you change the currency property
                ' Change Valuation method to Average if the currency chosen is the Base Currency
                ' Update Exchange rate from the Currency Detail if the Valuation method is changed
                .AddDependentProperty(_CurrencyProperty, _ValuationMethodProperty)

            End With

        End Sub

        ''' <summary>
        ''' Update the Period Choice from the Dates
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As BalanceSheetReportPlatform, ByVal e As RuleArgs) As Boolean
            ' BypassPropertyChecks lets the shared rule set properties without CanWriteProperty
            ' blocking it, for example Period when the choice is not Custom, and without
            ' triggering the rules again.
            Using target.BypassPropertyChecks
                Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' Always reloads the details from the new Currency instead of relying on the lazy getter,
        ''' which would keep the old cached object. It returns True, so it never marks the object
        ''' invalid.
        ''' </summary>
        Private Shared Function UpdateCurrencyDetails(ByVal target As BalanceSheetReportPlatform, ByVal e As RuleArgs) As Boolean

            ' Update Currency Details
            target.LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(target.Currency))

            ' LoadProperty here does not run rules on ValuationMethod; ExchangeRate is refreshed
            ' only because the dependent-property link runs UpdateExchangeRate afterwards.
            If target.CurrencyDetails.IsBaseCurrency Then
                target.LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            End If

            Return True

        End Function

        ''' <summary>
        ''' Copies the matching rate from CurrencyDetails for the three built-in methods. For
        ''' example, Buy stores BuyRate in ExchangeRate. Any other method, such as
        ''' CustomExchangeRate, exits early and keeps the rate the user typed. It always returns
        ''' True.
        ''' </summary>
        Private Shared Function UpdateExchangeRate(ByVal target As BalanceSheetReportPlatform, ByVal e As RuleArgs) As Boolean

            Dim rate As Decimal

            Select Case target.ValuationMethod
                Case CurrencyValuationMethod.Average : rate = target.CurrencyDetails.AverageRate
                Case CurrencyValuationMethod.Buy : rate = target.CurrencyDetails.BuyRate
                Case CurrencyValuationMethod.Sell : rate = target.CurrencyDetails.SellRate
                Case Else : Return True
            End Select

            target.LoadProperty(_ExchangeRateProperty, rate)
            Return True

        End Function

#End Region

    End Class


End Namespace
