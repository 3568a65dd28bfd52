' Holds the filter settings for a project financial position report and turns them into a
' stored-procedure call and a set of report parameters. The constructor gives every filter a
' default. Validation rules then keep dependent values in step: a period choice drives the period,
' a currency change reloads the cached currency details and can reset the valuation method, and a
' valuation method change picks the matching exchange rate. CanWriteProperty locks fields whose
' meaning depends on another choice, such as segments above the zoom level. GetReportData and
' GetParameters read the settled values when the report runs.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace Reporting.GeneralLedger

    ''' <summary>
    ''' Report object built on CSLA managed properties. It exposes its period and currency settings
    ''' through IFinancialPeriod and ICurrencyReport, and AddBusinessRules registers the shared
    ''' ValidFinancialPeriod rule against the IFinancialPeriod view.
    ''' </summary>
    <Serializable()> _
    Public Class ProjectFinancialPositionReportPlatform
        Inherits ReportingBusinessBase(Of ProjectFinancialPositionReportPlatform)
        Implements IFinancialPeriod, ICurrencyReport


#Region " Business Properties and Methods "


#Region " Property Definitions "

        ''' <summary>
        ''' Each PropertyInfo registers a managed field with the CSLA field manager. The getters and
        ''' setters below go through these fields, so rules and CanWriteProperty apply to
        ''' SetProperty calls, while LoadProperty writes the field directly without either.
        ''' </summary>
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountId)
        Private Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProjectId)
        Private Shared ReadOnly _ZoomLevelProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ZoomLevel)
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of  FinancialPeriodAndDateChoice) = RegisterProperty(Of  FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Private Shared ReadOnly _PeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Period)
        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)
        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)
        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)
        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)
        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)
        Private Shared ReadOnly _IncludeZeroProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeZero)
        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
        ''' <summary>
        ''' This field is only a cache: it is filled on the first read of CurrencyDetails or
        ''' reloaded by UpdateCurrencyDetails, and no setter writes it.
        ''' </summary>
        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) CType(c, ICurrencyReport).CurrencyDetails)
        Private Shared ReadOnly _ValuationMethodProperty As PropertyInfo(Of CurrencyValuationMethod) = RegisterProperty(Of CurrencyValuationMethod)(Function(c) c.ValuationMethod)
        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Set directly or through the SourceList override. It carries no ReportParameter
        ''' attribute, unlike the filter properties below.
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
        ''' The lookup SQL fills {0} with the chosen project id and returns the project's code
        ''' followed by its name in brackets. For example, code P01 and name Main give "P01 (Main)".
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        <Required()>
        Public Property ProjectId() As Integer
            Get
                Return GetProperty(_ProjectIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The lookup SQL returns the name of the highest segment level at or below {0} that has a
        ''' non-empty mask. For {0} = 3, if level 3 has an empty mask, it falls back to level 2's
        ''' name. CanWriteProperty uses this value to unlock Segment2 to Segment5.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountZoomLookUpEdit", ParameterControlCategory.Sorting, 0, "DECLARE @Output NVARCHAR(255) SELECT TOP 1 @Output = SegmentName FROM [gl].[SegmentLevel] WHERE SegmentMask <> '' AND ((SegmentLevelId = {0}) OR (SegmentLevelId < {0})) ORDER BY SegmentLevelId DESC;SELECT @Output")>
        <Required()>
        Public Property ZoomLevel() As Integer
            Get
                Return GetProperty(_ZoomLevelProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ZoomLevelProperty, value)
            End Set
        End Property

        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IFinancialPeriod.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Public Property Period() As Integer Implements IFinancialPeriod.Period
            Get
                Return GetProperty(_PeriodProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PeriodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The SQL joins the SegmentCode of every id listed in {0} into one comma-separated string.
        ''' Segment2 to Segment5 use the same query with their own level and order index.
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level1)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level1, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment1() As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property

        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level2)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level2, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment2() As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property

        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level3)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level3, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment3() As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property

        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level4)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level4, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment4() As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property

        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level5)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level5, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment5() As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property

        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8, "")>
        Public Property IncludeZero() As Boolean
            Get
                Return GetProperty(_IncludeZeroProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeZeroProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Write-only: a value assigned to this base-class property is stored in AccountId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(ByVal value As String)
                Me.AccountId = value
            End Set
        End Property


        Public Property Currency() As Integer Implements ICurrencyReport.Currency
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' On the first read, loads details for the current Currency and then returns the cached
        ''' copy. Later Currency changes refresh it only through UpdateCurrencyDetails, so reading
        ''' it before Currency is set caches details for the default value 0.
        ''' </summary>
        ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements ICurrencyReport.CurrencyDetails
            Get
                If Not FieldManager.FieldExists(_CurrencyDetailsProperty) Then
                    LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(Me.Currency))
                End If
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Editable only for a non-base currency. Setting it runs UpdateExchangeRate.
        ''' </summary>
        Property ValuationMethod() As CurrencyValuationMethod Implements ICurrencyReport.ValuationMethod
            Get
                Return GetProperty(_ValuationMethodProperty)
            End Get
            Set(ByVal value As CurrencyValuationMethod)
                SetProperty(_ValuationMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Editable only when ValuationMethod is CustomExchangeRate. For the other methods,
        ''' UpdateExchangeRate overwrites it from the currency details.
        ''' </summary>
        Property ExchangeRate() As Decimal Implements ICurrencyReport.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9, "")>
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Passes the report's display name and the template to the base GetObject.
        ''' </summary>
        Public Overloads Shared Function GetReport(ByVal defaultTemplate As String) As ProjectFinancialPositionReportPlatform
            Return GetObject("Project Financial Position", defaultTemplate)
        End Function

        Public Sub New()
            MyBase.New()
            ' Defaults are written with LoadProperty, so no rule or write check fires while the
            ' object is half built; the rules are run explicitly at the end. Each segment starts
            ' at "-2" and both flags start off.
            Me.LoadProperty(_Segment1Property, "-2")
            Me.LoadProperty(_Segment2Property, "-2")
            Me.LoadProperty(_Segment3Property, "-2")
            Me.LoadProperty(_Segment4Property, "-2")
            Me.LoadProperty(_Segment5Property, "-2")
            Me.LoadProperty(_IncludeZeroProperty, False)
            Me.LoadProperty(_IncludeSubProjectsProperty, False)
            Me.LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)

            ' LINQ First throws InvalidOperationException on an empty list, so construction needs
            ' at least one zoom level. The first entry's Id becomes the default.
            Me.LoadProperty(_ZoomLevelProperty, AccountZoomLookupInfoList.GetList().First.Id)
            ' Order matters here. Currency must be loaded before CurrencyDetails is read two lines
            ' below, because that first read caches the details for whatever Currency holds at
            ' that moment.
            Me.LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetBaseCurrency.Id)
            Me.LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            ' Seeds the rate with the average rate, matching the Average method just loaded. This
            ' is the same value UpdateExchangeRate would pick.
            Me.LoadProperty(_ExchangeRateProperty, CurrencyDetails.AverageRate)

            ' Runs only the period-choice rule (UpdatePeriodChoice) first. It therefore has acted
            ' before the full pass below checks every rule, including ValidFinancialPeriod on
            ' Period.
            Me.ValidationRules.CheckRules(_PeriodChoiceProperty)

            Me.ValidationRules.CheckRules()
        End Sub

        Public Overrides Function GetReportData() As System.Data.DataSet
            ' The Using blocks dispose the command and the company connection manager even if the
            ' query throws.
            Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(mgr.Connection(), "[rpt].[ProjectFinancialPosition]")
                    ' Each segment filter string is sent as a table parameter. A segment the user
                    ' never set still carries the "-2" loaded by the constructor.
                    cmd.Parameters.AddTableParameter("@Segment1", Me.Segment1)
                    cmd.Parameters.AddTableParameter("@Segment2", Me.Segment2)
                    cmd.Parameters.AddTableParameter("@Segment3", Me.Segment3)
                    cmd.Parameters.AddTableParameter("@Segment4", Me.Segment4)
                    cmd.Parameters.AddTableParameter("@Segment5", Me.Segment5)
                    cmd.Parameters.AddWithValue("@ProjectId", Me.ProjectId)
                    cmd.Parameters.AddWithValue("@IncludeSubProjects", Me.IncludeSubProjects)

                    ' The zoom level goes to the procedure under the name @SegmentLevel.
                    cmd.Parameters.AddWithValue("@SegmentLevel", Me.ZoomLevel)


                    cmd.Parameters.AddWithValue("@EndPeriodId", Me.Period)
                    cmd.Parameters.AddWithValue("@IncludeZero", Me.IncludeZero)

                    ' Loads the results with three table names: Company, Project and
                    ' ProjectFinancialPosition.
                    Return LoadDataSet(cmd, "Company", "Project", "ProjectFinancialPosition")
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Adds heading entries on top of the base dictionary. Dictionary.Add throws
        ''' ArgumentException if the base already holds one of these keys.
        ''' </summary>
        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)
            Dim parentParameters As Dictionary(Of String, Object) = MyBase.GetParameters()

            ' For Period = 12, the MTD heading is the description and year of period 12, and the
            ' YTD heading is that of period 11.
            parentParameters.Add("MtdHeading", Me.GetPeriodName(Me.Period))
            parentParameters.Add("YtdHeading", Me.GetPeriodName(Me.Period - 1))

            parentParameters.Add("MTDHeadingThisMonthLastYr", "This time Last year")

            Return parentParameters
        End Function

        Private Function GetPeriodName(periodNo As Integer) As String
            Dim parameters As New Dictionary(Of String, Object)
            parameters.Add("@PeriodId", periodNo)
            Return ScalarCommand.Execute(Of String)(String.Format("Select {0} + ' ' + str(Year({1})) FROM {2} WHERE ({3} = @PeriodId) ", "Description", "EndDate", "[gl].[Period]", "PeriodId"), parameters)
        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' While IsSerialized is set, every property is writable, so restoring state is not
            ' blocked by the dependency checks below.
            If Me.IsSerialized Then
                Return True
            Else
                Select Case propertyName
                    Case _PeriodProperty.Name
                        Return Me.PeriodChoice = FinancialPeriodAndDateChoice.Custom
                    ' A segment is writable only when ZoomLevel reaches its level. With ZoomLevel
                    ' 3, Segment2 and Segment3 are open but Segment4 and Segment5 are not.
                    ' Segment1 and any unlisted name fall through to the base check.
                    Case _Segment2Property.Name
                        Return Me.ZoomLevel >= 2
                    Case _Segment3Property.Name
                        Return Me.ZoomLevel >= 3
                    Case _Segment4Property.Name
                        Return Me.ZoomLevel >= 4
                    Case _Segment5Property.Name
                        Return Me.ZoomLevel >= 5
                    Case _ValuationMethodProperty.Name
                        ' Reading CurrencyDetails here can trigger the lazy load for the current
                        ' Currency.
                        Return Not Me.CurrencyDetails.IsBaseCurrency
                    Case _ExchangeRateProperty.Name
                        Return ValuationMethod = CurrencyValuationMethod.CustomExchangeRate
                    Case Else
                        Return MyBase.CanWriteProperty(propertyName)
                End Select
            End If
        End Function

#Region "Business Rules"
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            Dim rules As ValidationRules = ValidationRules

            rules.AddRule(Of IFinancialPeriod)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidFinancialPeriod, _PeriodProperty)
            rules.AddRule(Of ProjectFinancialPositionReportPlatform)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
            rules.AddRule(Of ProjectFinancialPositionReportPlatform)(AddressOf UpdateCurrencyDetails, _CurrencyProperty)
            rules.AddRule(Of ProjectFinancialPositionReportPlatform)(AddressOf UpdateExchangeRate, _ValuationMethodProperty)

            ' Marks ValuationMethod as dependent on Currency, so a currency change also reruns
            ' UpdateExchangeRate. That rule runs after UpdateCurrencyDetails has refreshed the
            ' details and possibly reset the method, so the rate follows the new currency.
            rules.AddDependentProperty(_CurrencyProperty, _ValuationMethodProperty)


        End Sub

        ''' <summary>
        ''' BypassPropertyChecks lets the shared rule write properties without the CanWriteProperty
        ''' checks. Those checks would otherwise refuse Period unless PeriodChoice is Custom.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As ProjectFinancialPositionReportPlatform, e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return Calvefen.Vision.Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' Always returns True, so it never marks the object invalid. It reloads details for the
        ''' new Currency and, for the base currency, forces Average, which fits ValuationMethod
        ''' being locked in that case.
        ''' </summary>
        Private Shared Function UpdateCurrencyDetails(target As ProjectFinancialPositionReportPlatform, e As RuleArgs) As Boolean

            target.LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(target.Currency))
            If target.CurrencyDetails.IsBaseCurrency Then
                target.LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Picks the rate that matches the method; for example, Buy loads CurrencyDetails.BuyRate.
        ''' CustomExchangeRate and any other value return early and leave the entered ExchangeRate
        ''' untouched. Every path returns True.
        ''' </summary>
        Private Shared Function UpdateExchangeRate(target As ProjectFinancialPositionReportPlatform, e As RuleArgs) As Boolean
            Dim rate As Decimal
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
