' Holds the settings for a comparative project profit and loss report and turns them into a stored
' procedure call plus heading values. The settings are the project, segment filters, zoom level,
' period range and currency choices. The constructor sets defaults and runs the rules once. After
' that, the rules registered in AddBusinessRules keep derived values in step: changing
' PeriodChoice refreshes the periods, and changing Currency or ValuationMethod refreshes the
' cached currency details and the exchange rate. CanWriteProperty uses those same values to decide
' which fields can be edited, and GetReportData and GetParameters read the final state when the
' report runs.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.GeneralLedger

    ''' <summary>
    ''' Marked Serializable; while IsSerialized is set, CanWriteProperty skips all of its gates and
    ''' lets every property be written.
    ''' </summary>
    <Serializable>
    Public Class ProjectProfitAndLossComparativeReportPlatform
        Inherits ReportingBusinessBase(Of ProjectProfitAndLossComparativeReportPlatform)
        Implements IFinancialPeriodRange, ICurrencyReport

#Region " Business Properties & Methods "

#Region " Properties "

        ''' <summary>
        ''' A plain string that is filled through SourceList; it has no report parameter attribute
        ''' and no rule attached.
        ''' </summary>
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountId)
        Public Property AccountId() As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProjectId)
        ''' <summary>
        ''' Required, and the ProjectRequired rule also checks that the id exists in [gl].[Project];
        ''' the attached query puts the chosen id into {0} and returns the project as its code
        ''' followed by its name in brackets.
        ''' </summary>
        <Required>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Public Property ProjectId() As Integer
            Get
                Return GetProperty(_ProjectIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_ProjectIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level1)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level1, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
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
        ''' Same pattern as Segment1 at level 2, but CanWriteProperty allows edits only when
        ''' ZoomLevel is 2 or more; below that it keeps the constructor's "-2".
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level2)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level2, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment2 As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)
        ''' <summary>
        ''' Level 3 filter; it can be edited only when ZoomLevel is at least 3.
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level3)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level3, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment3 As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)
        ''' <summary>
        ''' Level 4 filter; it can be edited only when ZoomLevel is at least 4.
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level4)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level4, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment4 As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)
        ''' <summary>
        ''' Level 5 filter; it can be edited only when ZoomLevel is 5 or more.
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level5)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level5, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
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
            Set(ByVal value As Integer)
                SetProperty(_ZoomLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11, "")>
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Overrides the base's write-only SourceList and stores whatever is assigned in AccountId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(ByVal Value As String)
                AccountId = Value
            End Set
        End Property

#Region " IFinancialPeriodRange "

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' Changing it runs UpdatePeriodChoice; StartPeriod and EndPeriod can only be edited
        ''' directly when the choice is Custom.
        ''' </summary>
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IFinancialPeriodRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartPeriod)
        Public Property StartPeriod As Integer Implements IFinancialPeriodRange.StartPeriod
            Get
                Return GetProperty(_StartPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                ' With SuppressException, a write that CanWriteProperty refuses (any choice except
                ' Custom) is quietly dropped instead of raising an error.
                SetProperty(_StartPeriodProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        Private Shared ReadOnly _EndPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EndPeriod)
        Public Property EndPeriod As Integer Implements IFinancialPeriodRange.EndPeriod
            Get
                Return GetProperty(_EndPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                ' Refused writes are dropped here in the same way as StartPeriod; a change here
                ' also re-runs the StartPeriod rules through the dependency set in
                ' AddBusinessRules.
                SetProperty(_EndPeriodProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

#End Region

#Region " ICurrencyReport "

        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
        ''' <summary>
        ''' Changing it runs UpdateCurrencyDetails and, through the dependency on ValuationMethod,
        ''' UpdateExchangeRate.
        ''' </summary>
        Public Property Currency() As Integer Implements ICurrencyReport.Currency
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_CurrencyProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.CurrencyDetails)
        Private ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements ICurrencyReport.CurrencyDetails
            Get
                ' On the first read, loads the details for the current Currency and caches them.
                ' UpdateCurrencyDetails replaces the cache whenever Currency changes, so later
                ' reads see the new currency.
                If Not FieldManager.FieldExists(_CurrencyDetailsProperty) Then LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(Currency))
                Return (GetProperty(_CurrencyDetailsProperty))
            End Get
        End Property

        Private Shared ReadOnly _ValuationMethodProperty As PropertyInfo(Of CurrencyValuationMethod) = RegisterProperty(Of CurrencyValuationMethod)(Function(c) c.ValuationMethod)
        ''' <summary>
        ''' Writable only for a currency other than the base currency; UpdateCurrencyDetails forces
        ''' it back to Average when the base currency is chosen.
        ''' </summary>
        Public Property ValuationMethod() As CurrencyValuationMethod Implements ICurrencyReport.ValuationMethod
            Get
                Return GetProperty(_ValuationMethodProperty)
            End Get
            Set(ByVal Value As CurrencyValuationMethod)
                SetProperty(_ValuationMethodProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
        ''' <summary>
        ''' Filled by UpdateExchangeRate from the currency's average, buy or sell rate; a value can
        ''' be typed in only when ValuationMethod is CustomExchangeRate.
        ''' </summary>
        Public Property ExchangeRate() As Decimal Implements ICurrencyReport.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(ByVal Value As Decimal)
                SetProperty(_ExchangeRateProperty, Value)
            End Set
        End Property

#End Region

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Loads the report object through the base GetObject under the fixed report title and the
        ''' given default template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As ProjectProfitAndLossComparativeReportPlatform
            Return GetObject("Project Profit & Loss Comparative Statement", defaultTemplate)
        End Function

        ''' <summary>
        ''' LoadProperty writes values without running rules or write checks, so the order here
        ''' matters. Currency must be loaded before ExchangeRate: reading CurrencyDetails at that
        ''' point caches the details for that currency, and its average rate becomes the starting
        ''' rate. The zoom level starts at the first entry of the zoom lookup list.
        ''' </summary>
        Public Sub New()
            LoadProperty(_Segment1Property, "-2")
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_IncludeSubProjectsProperty, False)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_ZoomLevelProperty, AccountZoomLookupInfoList.GetList().FirstOrDefault().Id)
            LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetBaseCurrency().Id)
            LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            LoadProperty(_ExchangeRateProperty, CurrencyDetails.AverageRate)
            ' The rules are run by hand because LoadProperty skips them. PeriodChoice goes first
            ' so UpdatePeriodChoice acts on the CurrentPeriod choice before the full pass checks
            ' the periods.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If Me.IsSerialized Then Return True

            Select Case propertyName
                Case _StartPeriodProperty.Name
                    ' StartPeriod and EndPeriod can only be edited for the Custom choice; for any
                    ' other choice they are left to UpdatePeriodChoice.
                    If PeriodChoice = FinancialPeriodAndDateChoice.Custom Then
                        Return MyBase.CanWriteProperty(propertyName)
                    Else
                        Return False
                    End If
                Case _EndPeriodProperty.Name
                    If PeriodChoice = FinancialPeriodAndDateChoice.Custom Then
                        Return MyBase.CanWriteProperty(propertyName)
                    Else
                        Return False
                    End If
                Case _Segment2Property.Name
                    ' Each deeper segment opens only when the zoom reaches its level. For example,
                    ' with ZoomLevel 3, Segment2 and Segment3 are writable while Segment4 and
                    ' Segment5 are not. Segment1 falls through to the default case.
                    If ZoomLevel >= 2 Then Return MyBase.CanWriteProperty(propertyName) Else Return False
                Case _Segment3Property.Name
                    If ZoomLevel >= 3 Then Return MyBase.CanWriteProperty(propertyName) Else Return False
                Case _Segment4Property.Name
                    If ZoomLevel >= 4 Then Return MyBase.CanWriteProperty(propertyName) Else Return False
                Case _Segment5Property.Name
                    If ZoomLevel >= 5 Then Return MyBase.CanWriteProperty(propertyName) Else Return False
                Case _ValuationMethodProperty.Name
                    ' For the base currency the method stays locked; otherwise it returns True
                    ' directly without asking the base check, and the ExchangeRate case below does
                    ' the same.
                    If CurrencyDetails.IsBaseCurrency Then Return False Else Return True
                Case _ExchangeRateProperty.Name
                    ' A typed rate is allowed only under CustomExchangeRate; for the other
                    ' methods, UpdateExchangeRate supplies the rate.
                    If ValuationMethod = CurrencyValuationMethod.CustomExchangeRate Then Return True Else Return False
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        ''' <summary>
        ''' Calls [rpt].[ProjectProfitAndLossComparative] with the current filter values; the Using
        ''' blocks close the command and the connection once the data set has been loaded.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            ' Fetch the report data.
            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(connection.Connection, "[rpt].[ProjectProfitAndLossComparative]")
                    command.Parameters.AddTableParameter("@Segment1", Segment1)
                    command.Parameters.AddTableParameter("@Segment2", Segment2)
                    command.Parameters.AddTableParameter("@Segment3", Segment3)
                    command.Parameters.AddTableParameter("@Segment4", Segment4)
                    command.Parameters.AddTableParameter("@Segment5", Segment5)
                    command.Parameters.AddWithValue("@ProjectId", ProjectId)
                    command.Parameters.AddWithValue("@SegmentLevel", ZoomLevel)
                    command.Parameters.AddWithValue("@StartPeriodId", StartPeriod)
                    command.Parameters.AddWithValue("@EndPeriodId", EndPeriod)
                    command.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)

                    ' The three names label the tables of the returned data set; keep them in step
                    ' with the result sets the procedure returns.
                    Return LoadDataSet(command, {"Company", "Project", "ProjectProfitAndLossComparative"})
                End Using
            End Using

        End Function

        Public Overrides Function GetParameters() As Dictionary(Of String, Object)
            ' This local dictionary feeds only the year-to-date query below; the dictionary that
            ' is returned starts from the base parameters instead.
            Dim parameters As New Dictionary(Of String, Object)
            parameters.Add("@StartPeriodId", StartPeriod)
            parameters.Add("@EndPeriodId", EndPeriod)

            ' Get the period descriptions.
            Dim StartPeriodDescription As String = ScalarCommand.Execute(Of String)(String.Format("Select {0} + ' ' + LTRIM(str(Year({1}))) FROM {2} WHERE ({3} = {4})", "Description", "StartDate", "[gl].[Period]", "PeriodId", Me.StartPeriod))
            Dim EndPeriodDescription As String = ScalarCommand.Execute(Of String)(String.Format("Select {0} + ' ' + LTRIM(str(Year({1}))) FROM {2} WHERE ({3} = {4})", "Description", "EndDate", "[gl].[Period]", "PeriodId", Me.EndPeriod))

            ' Build the heading.
            Dim customArgs As Dictionary(Of String, Object) = MyBase.GetParameters()
            ' When both texts match, as with a single period, the heading is that one text;
            ' otherwise it reads "start - end".
            customArgs.Add("MtdHeading", If(StartPeriodDescription.Equals(EndPeriodDescription), StartPeriodDescription, String.Format("{0} - {1}", StartPeriodDescription, EndPeriodDescription)))
            customArgs.Add("YtdHeading", "Year to Date")
            ' The WHERE filter on P2 keeps a row only when the start and end periods share a
            ' YearId. The flag is true only when this query gives a YearId above zero.
            Dim includeYtd As Boolean = ScalarCommand.Execute(Of Integer)(String.Format("SELECT P1.{0} FROM {1} P1 LEFT OUTER JOIN {1} P2 On P1.{0} = P2.{0} WHERE P1.{2} = @StartPeriodId AND P2.{2} = @EndPeriodId", "YearId", "[gl].[Period]", "PeriodId"), parameters) > 0
            customArgs.Add("IncludeYTD", includeYtd)
            Return customArgs
        End Function

#End Region

#End Region

#Region " Validation Rules "

#Region " Shared Rules "

        ''' <summary>
        ''' Runs when PeriodChoice changes. BypassPropertyChecks lets the shared rule write
        ''' StartPeriod and EndPeriod even though CanWriteProperty refuses them for choices other
        ''' than Custom. The bypass also stops rules from running automatically, so the StartPeriod
        ''' rules, which include the range check, are run by hand afterwards.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As ProjectProfitAndLossComparativeReportPlatform, ByVal e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Dim updated As Boolean = CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
                target.ValidationRules.CheckRules(_StartPeriodProperty)
                Return updated
            End Using
        End Function

        ''' <summary>
        ''' Counts matching rows in [gl].[Project] instead of only checking that an id is set; an
        ''' unset ProjectId of 0 fails with "Project is required." unless a project row has that id.
        ''' </summary>
        Private Shared Function ProjectRequired(ByVal target As ProjectProfitAndLossComparativeReportPlatform, ByVal e As RuleArgs) As Boolean
            Dim commandargs As New Dictionary(Of String, Object)
            commandargs.Add("@ProjectId", target.ProjectId)
            If (ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT({0}) FROM {1} WHERE {0} = @ProjectId", "ProjectId", "[gl].[Project]"), commandargs) = 0) Then
                e.Description = "Project is required."
                Return False
            End If
            Return True
        End Function

#Region " ICurrencyReport "

        ''' <summary>
        ''' Reloads the cached details for the new Currency, replacing whatever the CurrencyDetails
        ''' getter cached before. Choosing the base currency also resets ValuationMethod to Average
        ''' through LoadProperty, which runs no rules of its own; the dependency set in
        ''' AddBusinessRules is what then recomputes the rate.
        ''' </summary>
        Private Shared Function UpdateCurrencyDetails(ByVal target As ProjectProfitAndLossComparativeReportPlatform, ByVal e As RuleArgs) As Boolean
            target.LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(target.Currency))
            If target.CurrencyDetails.IsBaseCurrency Then target.LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            Return True
        End Function

        ''' <summary>
        ''' The rate is stored with LoadProperty, which runs no rules and skips the CanWriteProperty
        ''' check that would otherwise refuse ExchangeRate outside CustomExchangeRate.
        ''' </summary>
        Private Shared Function UpdateExchangeRate(ByVal target As ProjectProfitAndLossComparativeReportPlatform, ByVal e As RuleArgs) As Boolean
            Dim rate As Decimal

            ' Check the valuation method.
            Select Case target.ValuationMethod
                ' Average, Buy and Sell use the matching rate from the current details; any other
                ' method, such as CustomExchangeRate, returns early and keeps the rate already
                ' entered.
                Case CurrencyValuationMethod.Average
                    rate = target.CurrencyDetails.AverageRate
                Case CurrencyValuationMethod.Buy
                    rate = target.CurrencyDetails.BuyRate
                Case CurrencyValuationMethod.Sell
                    rate = target.CurrencyDetails.SellRate
                Case Else
                    Return True
            End Select

            ' Update the exchange rate based on the currency valuation method.
            target.LoadProperty(_ExchangeRateProperty, rate)
            Return True
        End Function

#End Region

#End Region

#Region " Common Rules "

        ''' <summary>
        ''' Each rule is attached to one property; the dependencies added below decide which other
        ''' property changes also trigger it.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Indicate which properties affect others and when.
                'Financial period and period/prior end date.
                .AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriod, _StartPeriodProperty)
                .AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriodRange, _StartPeriodProperty)

                .AddRule(Of ProjectProfitAndLossComparativeReportPlatform)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
                ' Runs whenever ProjectId changes and also in the constructor's full rule pass, so
                ' a new object starts out invalid until a project is chosen.
                .AddRule(Of ProjectProfitAndLossComparativeReportPlatform)(AddressOf ProjectRequired, _ProjectIdProperty)

                .AddDependentProperty(_EndPeriodProperty, _StartPeriodProperty)

                ' Currency.
                .AddRule(Of ProjectProfitAndLossComparativeReportPlatform)(AddressOf UpdateCurrencyDetails, _CurrencyProperty)
                .AddRule(Of ProjectProfitAndLossComparativeReportPlatform)(AddressOf UpdateExchangeRate, _ValuationMethodProperty)
                ' Changing Currency also re-runs the ValuationMethod rules, so once
                ' UpdateCurrencyDetails has refreshed the details, UpdateExchangeRate picks up the
                ' new currency's rate.
                .AddDependentProperty(_CurrencyProperty, _ValuationMethodProperty)
            End With
        End Sub

#End Region

#End Region


    End Class

End Namespace
