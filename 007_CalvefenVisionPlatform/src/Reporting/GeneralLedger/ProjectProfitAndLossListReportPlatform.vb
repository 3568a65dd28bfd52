' Holds the parameters for a project profit-and-loss report and turns them into a dataset and
' heading values for the report layout. A caller gets an instance through GetReport, and the
' constructor loads defaults and runs validation. After that, the CSLA rule chain keeps dependent
' values in step: a new currency reloads the currency details, which reruns the valuation rule
' that picks the exchange rate, and a new period choice rechecks the start period.
' CanWriteProperty decides which parameters are editable under the current choices. GetReportData
' passes the filters to a stored procedure, and GetParameters builds the period headings and the
' year-to-date flag.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Reporting.Validation
Imports Calvefen.Vision.Platform.Validation
Namespace Reporting.GeneralLedger
    ''' <summary>
    ''' Serializable, so an instance can be copied as a whole. While it is in that state,
    ''' CanWriteProperty lets every property be written.
    ''' </summary>
    <Serializable()>
    Public Class ProjectProfitAndLossListReportPlatform
        Inherits ReportingBusinessBase(Of ProjectProfitAndLossListReportPlatform)
        Implements IFinancialPeriodRange
        Implements ICurrencyReport

        ''' <summary>
        ''' Factory entry point. It hands the report title and the caller's template to the shared
        ''' base factory rather than building the object directly.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As ProjectProfitAndLossListReportPlatform
            Return ReportingBusinessBase(Of ProjectProfitAndLossListReportPlatform).GetObject("Project Profit & Loss Statement", defaultTemplate)
        End Function

        ''' <summary>
        ''' LoadProperty sets the defaults without triggering authorization or rules, so no rule
        ''' fires on a half-built object. Rules are run only at the end, once every default is in
        ''' place.
        ''' </summary>
        Public Sub New()
            ' All five segment filters start with the same literal value, "-2", which
            ' GetReportData later passes unchanged as table parameters.
            LoadProperty(_Segment1Property, "-2")
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_IncludeSubProjectsProperty, False)

            ' Defaults the period choice to the current period. Because of this, StartPeriod and
            ' EndPeriod are not writable until the choice becomes Custom.
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' The default zoom level is the Id of the first entry in the zoom lookup list, so it
            ' depends on that list's order.
            LoadProperty(_ZoomLevelProperty, AccountZoomLookupInfoList.GetList.FirstOrDefault.Id)
            ' Starts in the base currency with Average valuation. This matches the rule in
            ' UpdateCurrencyDetails, which forces Average whenever the currency is the base
            ' currency.
            LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetBaseCurrency.Id)
            LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            ' Reading CurrencyDetails here loads it lazily for the base currency set on the line
            ' above, so this order of steps matters.
            LoadProperty(_ExchangeRateProperty, CurrencyDetails.AverageRate)

            ' The period-choice rule runs first on its own, so its effects on the start period are
            ' in place before the full pass below checks every property.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Rule attached to PeriodChoice. It delegates the change to the shared period-choice rule
        ''' and then rechecks StartPeriod, because the period range rules are registered only on
        ''' StartPeriod.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As ProjectProfitAndLossListReportPlatform, ByVal e As RuleArgs) As Boolean
            ' Property checks are bypassed inside this block, so anything the shared rule writes
            ' is not blocked by CanWriteProperty. Without the bypass, StartPeriod and EndPeriod
            ' would refuse writes unless the choice is Custom.
            Using (target.BypassPropertyChecks)
                Dim result = Global.Calvefen.Vision.Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
                target.ValidationRules.CheckRules(_StartPeriodProperty)
                Return result
            End Using
        End Function

        ''' <summary>
        ''' Rule attached to ProjectId. It fails unless a row with that id exists in [gl].[Project].
        ''' For example, the default ProjectId of 0 fails unless a project with id 0 is stored.
        ''' </summary>
        Private Shared Function ProjectRequired(ByVal target As ProjectProfitAndLossListReportPlatform, ByVal e As RuleArgs) As Boolean
            Dim parameters As New Dictionary(Of String, Object)
            parameters.Add("@ProjectId", target.ProjectId)
            ' The id travels as the @ProjectId parameter. Only the column and table names are
            ' formatted into the SQL text.
            Dim ct As Integer =
                ScalarCommand.Execute(Of Integer)(
                    String.Format("SELECT COUNT({0}) FROM {1} WHERE {0} = @ProjectId", "ProjectId",
                                  "[gl].[Project]"), parameters)
            If (ct = 0) Then
                e.Description = "Project is required."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Rule attached to Currency. It reloads the details for the new currency so the cached
        ''' CurrencyDetails field does not stay on the old one.
        ''' </summary>
        Private Shared Function UpdateCurrencyDetails(target As ProjectProfitAndLossListReportPlatform, e As RuleArgs) As Boolean
            target.LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(target.Currency))
            ' A base currency has no choice of valuation, so Average is forced. The same condition
            ' makes ValuationMethod read-only in CanWriteProperty.
            If (target.CurrencyDetails.IsBaseCurrency) Then target.LoadProperty(_ValuationMethodProperty,
                                                                                CurrencyValuationMethod.Average)

            Return True
        End Function

        ''' <summary>
        ''' Rule attached to ValuationMethod, and also rerun after a Currency change through the
        ''' dependency. It copies the rate that matches the method from the current CurrencyDetails.
        ''' </summary>
        Private Shared Function UpdateExchangeRate(target As ProjectProfitAndLossListReportPlatform, e As RuleArgs) As Boolean
            Dim rate As Decimal
            Select Case target.ValuationMethod
                Case CurrencyValuationMethod.Average
                    rate = target.CurrencyDetails.AverageRate
                Case CurrencyValuationMethod.Buy
                    rate = target.CurrencyDetails.BuyRate
                Case CurrencyValuationMethod.Sell
                    rate = target.CurrencyDetails.SellRate
                ' Any other method, such as CustomExchangeRate, leaves the user-entered
                ' ExchangeRate untouched. That is also the only method under which
                ' CanWriteProperty allows ExchangeRate to be edited.
                Case Else
                    Return True
            End Select
            ' LoadProperty writes the rate without running rules or authorization, so it works
            ' even while ExchangeRate is read-only.
            target.LoadProperty(_ExchangeRateProperty, rate)
            Return True
        End Function

#Region " Properties "

        ''' <summary>
        ''' Write-only base override. Whatever the caller supplies is stored in AccountId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                Me.AccountId = value
            End Set
        End Property

        Public Property AccountId() As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AccountId)

        ''' <summary>
        ''' The attribute's SQL takes the chosen id in place of {0} and selects the project's
        ''' display text as "Code (Name)".
        ''' </summary>
        <Required> _
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 3,
            "DECLARE @Output NVARCHAR(255) " &
            "SELECT @Output = [Code] + ' (' + [Name] + ')' " &
            "FROM [gl].[Project] " &
            "WHERE [ProjectId] = {0}; " &
            "SELECT @Output")> _
        Public Property ProjectId() As Integer
            Get
                Return GetProperty(_ProjectIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectIdProperty, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.ProjectId)

        ''' <summary>
        ''' The attribute's SQL takes a list of segment ids in place of {0} and joins their codes
        ''' with commas. COALESCE skips the comma before the first code, so codes X and Y give
        ''' "X,Y".
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level1)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level1, 4,
            "DECLARE @Output NVARCHAR(255) " &
            "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
            "FROM [gl].[Segment] " &
            "WHERE [SegmentId] IN ({0});" &
            "SELECT @Output")>
        Public Property Segment1() As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(m) m.Segment1)

        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level2)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level2, 5,
            "DECLARE @Output NVARCHAR(255) " &
            "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
            "FROM [gl].[Segment] " &
            "WHERE [SegmentId] IN ({0});" &
            "SELECT @Output")>
        Public Property Segment2() As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(m) m.Segment2)

        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level3)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level3, 6,
            "DECLARE @Output NVARCHAR(255) " &
            "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
            "FROM [gl].[Segment] " &
            "WHERE [SegmentId] IN ({0});" &
            "SELECT @Output")>
        Public Property Segment3() As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(m) m.Segment3)

        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level4)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level4, 7,
            "DECLARE @Output NVARCHAR(255) " &
            "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
            "FROM [gl].[Segment] " &
            "WHERE [SegmentId] IN ({0});" &
            "SELECT @Output")>
        Public Property Segment4() As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(m) m.Segment4)

        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level5)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level5, 8,
            "DECLARE @Output NVARCHAR(255) " &
            "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
            "FROM [gl].[Segment] " &
            "WHERE [SegmentId] IN ({0});" &
            "SELECT @Output")>
        Public Property Segment5() As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(m) m.Segment5)

        ''' <summary>
        ''' The display SQL picks the SegmentName of the highest level at or below the chosen one
        ''' whose SegmentMask is not empty. For example, choosing 4 when level 4 has an empty mask
        ''' shows the level 3 name.
        ''' </summary>
        <Required>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountZoomLookUpEdit",
            ParameterControlCategory.Sorting, 0,
            "DECLARE @Output NVARCHAR(255) " &
            "SELECT TOP 1 @Output = SegmentName " &
            "FROM [gl].[SegmentLevel] " &
            "WHERE SegmentMask <> '' AND ((SegmentLevelId = {0}) OR (SegmentLevelId < {0})) " &
            "ORDER BY SegmentLevelId DESC;" &
            "SELECT @Output")>
        Public Property ZoomLevel() As Integer
            Get
                Return GetProperty(_ZoomLevelProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ZoomLevelProperty, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _ZoomLevelProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(m) m.ZoomLevel)

        ''' <summary>
        ''' Read-only after construction only through CanWriteProperty's base check. It defaults to
        ''' False in the constructor and is passed straight to the stored procedure.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11)>
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(m) m.IncludeSubProjects)

#End Region

#Region "IFinancialPeriodRange Properties"

        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IFinancialPeriodRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(m) m.PeriodChoice)

        Public Property StartPeriod() As Integer Implements IFinancialPeriodRange.StartPeriod
            Get
                Return GetProperty(_StartPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                ' With SuppressException, a write that CanWriteProperty denies (PeriodChoice not
                ' Custom) is dropped silently instead of throwing.
                SetProperty(_StartPeriodProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _StartPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(m) m.StartPeriod)

        Public Property EndPeriod() As Integer Implements IFinancialPeriodRange.EndPeriod
            Get
                Return GetProperty(_EndPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_EndPeriodProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _EndPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(m) m.EndPeriod)

        ''' <summary>
        ''' Changing this runs UpdateCurrencyDetails and, through the dependency,
        ''' UpdateExchangeRate, in that order.
        ''' </summary>
        Public Property Currency() As Integer Implements ICurrencyReport.Currency
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(m) m.Currency)

        ''' <summary>
        ''' Lazily loaded. If the field has never been set, the details are fetched for the current
        ''' Currency on first read, and later reads return the stored value until
        ''' UpdateCurrencyDetails replaces it.
        ''' </summary>
        Private ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements ICurrencyReport.CurrencyDetails
            Get
                If Not FieldManager.FieldExists(_CurrencyDetailsProperty) Then
                    LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(Currency))
                End If
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(m) m.CurrencyDetails)

        Public Property ValuationMethod() As CurrencyValuationMethod Implements ICurrencyReport.ValuationMethod
            Get
                Return GetProperty(_ValuationMethodProperty)
            End Get
            Set(ByVal value As CurrencyValuationMethod)
                SetProperty(_ValuationMethodProperty, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _ValuationMethodProperty As PropertyInfo(Of CurrencyValuationMethod) = RegisterProperty(Of CurrencyValuationMethod)(Function(m) m.ValuationMethod)

        Public Property ExchangeRate() As Decimal Implements ICurrencyReport.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

        ' ReSharper disable once InconsistentNaming
        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(m) m.ExchangeRate)

#End Region

#Region " Methods "

        ''' <summary>
        ''' Runs the [rpt].[ProjectProfitAndLoss] procedure on the platform connection. The
        ''' connection manager and command are disposed once the dataset is loaded.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection,
                                                                  "[rpt].[ProjectProfitAndLoss]")
                    ' The segment strings go through AddTableParameter, while the scalar filters
                    ' below use AddWithValue.
                    cmd.Parameters.AddTableParameter("@Segment1", Me.Segment1)
                    cmd.Parameters.AddTableParameter("@Segment2", Me.Segment2)
                    cmd.Parameters.AddTableParameter("@Segment3", Me.Segment3)
                    cmd.Parameters.AddTableParameter("@Segment4", Me.Segment4)
                    cmd.Parameters.AddTableParameter("@Segment5", Me.Segment5)
                    cmd.Parameters.AddWithValue("@ProjectId", Me.ProjectId)
                    cmd.Parameters.AddWithValue("@SegmentLevel", Me.ZoomLevel)
                    cmd.Parameters.AddWithValue("@StartPeriodId", Me.StartPeriod)
                    cmd.Parameters.AddWithValue("@EndPeriodId", Me.EndPeriod)
                    cmd.Parameters.AddWithValue("@IncludeSubProjects", Me.IncludeSubProjects)
                    ' The three names listed are handed to LoadDataSet in this order, so they must
                    ' stay in step with the result sets the procedure returns.
                    Return LoadDataSet(cmd, {
                                    "Company",
                                    "Project",
                                    "ProjectProfitAndLoss"
                                })

                End Using
            End Using
        End Function

        ''' <summary>
        ''' Adds three values to the base class's parameters: a period heading, a fixed "Year to
        ''' Date" heading, and a flag that says whether the year-to-date columns should be shown.
        ''' </summary>
        Public Overrides Function GetParameters() As Dictionary(Of String, Object)
            Dim params As New Dictionary(Of String, Object)
            ' This local dictionary supplies @StartPeriodId and @EndPeriodId only to the
            ' year-to-date query below. The description queries instead embed the period ids
            ' directly in their text.
            params.Add("@StartPeriodId", Me.StartPeriod)
            params.Add("@EndPeriodId", Me.EndPeriod)
            Dim startPeriodDescription As String
            Dim endPeriodDescription As String

            ' Builds the period's Description followed by the year of its StartDate. The end query
            ' uses the year of EndDate instead.
            startPeriodDescription = ScalarCommand.Execute(Of String)(
                String.Format(
                    "Select {0} + ' ' + LTRIM(str(Year({1}))) FROM {2} WHERE ({3} = {4})",
                    "Description",
                    "StartDate",
                    "[gl].[Period]",
                    "PeriodId",
                    Me.StartPeriod))

            endPeriodDescription = ScalarCommand.Execute(Of String)(
                String.Format(
                    "Select {0} + ' ' + LTRIM(str(Year({1}))) FROM {2} WHERE ({3} = {4})",
                    "Description",
                    "EndDate",
                    "[gl].[Period]",
                    "PeriodId",
                    Me.EndPeriod))

            Dim reportHeadings As New Dictionary(Of String, Object)
            Dim baseParams = MyBase.GetParameters()

            ' When both descriptions are equal, for example when one period is chosen for both
            ' ends, the heading shows it once. Otherwise, descriptions A and B give "A - B".
            baseParams.Add("MtdHeading", If(startPeriodDescription.Equals(endPeriodDescription), startPeriodDescription, String.Format("{0} - {1}", startPeriodDescription, endPeriodDescription)))
            baseParams.Add("YtdHeading", "Year to Date")

            ' Determine if YTD columns should be displayed based on start period and end period, and add them.
            Dim displayYtd As Boolean = ScalarCommand.Execute(Of Int32)(
                String.Format("SELECT P1.{0} FROM {1} P1 LEFT OUTER JOIN {1} P2 On P1.{0} = P2.{0} WHERE P1.{2} = @StartPeriodId AND P2.{2} = @EndPeriodId",
                                    "YearId",
                                    "[gl].[Period]",
                                    "PeriodId"),
                params) > 0
            ' A row comes back only when the start and end periods share the same YearId, and that
            ' YearId must be above 0 for the year-to-date flag to be True.
            baseParams.Add("IncludeYTD", displayYtd)

            Return baseParams
        End Function

        ''' <summary>
        ''' Controls which parameters can be edited. Every property is writable while the object is
        ''' serialized. The period, segment and currency rules below apply only otherwise.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If Me.IsSerialized Then
                Return True
            Else
                ' Hide periods when choice isn't set to "Custom"
                Select Case propertyName
                    ' StartPeriod and EndPeriod can be written only under the Custom choice. Their
                    ' setters then quietly ignore writes in every other case.
                    Case _StartPeriodProperty.Name, _EndPeriodProperty.Name
                        If (Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom) Then Return False

                    ' Each lower segment opens only once the zoom level reaches it. For example,
                    ' ZoomLevel 3 leaves Segment2 and Segment3 to the base check but blocks
                    ' Segment4 and Segment5. Segment1 always goes to the base check.
                    Case _Segment2Property.Name
                        If (Me.ZoomLevel < 2) Then Return False

                    Case _Segment3Property.Name
                        If (Me.ZoomLevel < 3) Then Return False

                    Case _Segment4Property.Name
                        If (Me.ZoomLevel < 4) Then Return False

                    Case _Segment5Property.Name
                        If (Me.ZoomLevel < 5) Then Return False

                    ' These two cases return directly and skip the base check. ValuationMethod is
                    ' editable for any non-base currency, and ExchangeRate only under
                    ' CustomExchangeRate.
                    Case _ValuationMethodProperty.Name
                        Return Not CurrencyDetails.IsBaseCurrency

                    Case _ExchangeRateProperty.Name
                        Return ValuationMethod = CurrencyValuationMethod.CustomExchangeRate
                End Select
            End If

            ' Reached by properties with no case above, and by the period and segment cases that
            ' were not blocked.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first, and this report's rules are added after them.
            MyBase.AddBusinessRules()
            With ValidationRules
                ' Both period checks are registered on StartPeriod only. EndPeriod reaches them
                ' through the dependency registered below.
                .AddRule(Of IFinancialPeriodRange)(AddressOf Global.Calvefen.Vision.Platform.Validation.CommonRules.ValidFinancialPeriod, _StartPeriodProperty)
                .AddRule(Of IFinancialPeriodRange)(AddressOf Global.Calvefen.Vision.Platform.Validation.CommonRules.ValidFinancialPeriodRange, _StartPeriodProperty)
                .AddRule(Of ProjectProfitAndLossListReportPlatform)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
                .AddRule(Of ProjectProfitAndLossListReportPlatform)(AddressOf ProjectRequired, _ProjectIdProperty)
                ' Changing EndPeriod reruns the StartPeriod rules, so the range is checked again
                ' whichever end changes.
                .AddDependentProperty(_EndPeriodProperty, _StartPeriodProperty)

                .AddRule(Of ProjectProfitAndLossListReportPlatform)(AddressOf UpdateCurrencyDetails, _CurrencyProperty)
                .AddRule(Of ProjectProfitAndLossListReportPlatform)(AddressOf UpdateExchangeRate, _ValuationMethodProperty)
                ' Changing Currency reruns the ValuationMethod rule, so the exchange rate is
                ' refreshed from the newly loaded currency details.
                .AddDependentProperty(_CurrencyProperty, _ValuationMethodProperty)
            End With
        End Sub

#End Region

    End Class

End Namespace
