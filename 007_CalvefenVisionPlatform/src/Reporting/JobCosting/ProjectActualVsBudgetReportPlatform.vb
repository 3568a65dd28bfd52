' Builds a project actual-versus-budget report and holds the grouping, sorting, project filter and
' currency settings a user picks for it. Each setting is a registered property. A change of
' Currency reloads the cached currency details through a validation rule. The dependency on
' ValuationMethod then re-runs the exchange-rate rule, so ExchangeRate follows the new currency
' unless a custom rate is chosen. CanWriteProperty locks ValuationMethod and ExchangeRate
' according to that currency state. GetReportData sends only the project filters to the
' `[rpt].[JobProjectActualVsBudget]` procedure, and the currency goes out through GetParameters.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient


Namespace Reporting.JobCosting
    <Serializable()>
    Public Class ProjectActualVsBudgetReportPlatform
        Inherits ReportingBusinessBase(Of ProjectActualVsBudgetReportPlatform)
        Implements ICurrencyReport

#Region " Business Properties "

        Public Enum ProjectActualVsBudgetReportGroupBy
            None
            CostCentre
            Stage
        End Enum

        Public Enum ProjectActualVsBudgetReportSortBy
            Code
            Name
        End Enum

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of ProjectActualVsBudgetReportGroupBy) = _
            RegisterProperty(Of ProjectActualVsBudgetReportGroupBy)(Function(d) d.GroupBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ProjectActualVsBudgetReportGroupBy), 0)>
        Public Property GroupBy As ProjectActualVsBudgetReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As ProjectActualVsBudgetReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of ProjectActualVsBudgetReportSortBy) = _
            RegisterProperty(Of ProjectActualVsBudgetReportSortBy)(Function(d) d.SortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ProjectActualVsBudgetReportSortBy), 1)>
        Public Property SortBy As ProjectActualVsBudgetReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As ProjectActualVsBudgetReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(d) d.ProjectId)
        ''' <summary>
        ''' The lookup SQL puts ProjectId into {0} and returns the display text "Code (Name)" for
        ''' the chosen project.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        <Required()>
        Public Property ProjectId As Integer
            Get
                Return GetProperty(_ProjectIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(d) d.IncludeSubProjects)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 1)>
        Public Property IncludeSubProjects As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeZeroRecordsProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(d) d.IncludeZeroRecords)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 2)>
        Public Property IncludeZeroRecords As Boolean
            Get
                Return GetProperty(_IncludeZeroRecordsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeZeroRecordsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(d) d.Currency)
        <Required()>
        Public Property Currency As Integer Implements ICurrencyReport.Currency
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loads on first read from the current Currency and is cached after that. Later Currency
        ''' changes refresh it only through UpdateCurrencyDetails, so reading it earlier gives the
        ''' details for whatever Currency held then.
        ''' </summary>
        Public ReadOnly Property CurrencyDetails As Platform.Common.CurrencyDetailInfo Implements ICurrencyReport.CurrencyDetails
            Get
                If Not FieldManager.FieldExists(_CurrencyDetailsProperty) Then
                    LoadProperty(_CurrencyDetailsProperty, Platform.Common.CurrencyDetailInfo.GetObject(Me.Currency))
                End If
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of  _
                Calvefen.Vision.Platform.Common.CurrencyDetailInfo) = _
            RegisterProperty(Of Platform.Common.CurrencyDetailInfo)(Function(d) d.CurrencyDetails)

        Private Shared ReadOnly _ValuationMethodProperty As PropertyInfo(Of Enumerations.CurrencyValuationMethod) = _
            RegisterProperty(Of Enumerations.CurrencyValuationMethod)(Function(d) d.ValuationMethod)
        <Required()>
        Public Property ValuationMethod As Enumerations.CurrencyValuationMethod Implements ICurrencyReport.ValuationMethod
            Get
                Return GetProperty(_ValuationMethodProperty)
            End Get
            Set(value As Enumerations.CurrencyValuationMethod)
                SetProperty(_ValuationMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ExchangeRateProperty As _
            PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(d) d.ExchangeRate)
        Public Property ExchangeRate As Decimal Implements ICurrencyReport.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Once serialized, every property is writable. Otherwise ValuationMethod can be written
        ''' only for a non-base currency, and ExchangeRate only when the custom rate method is
        ''' chosen, so a base currency stays on its rules-set rate.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Me.IsSerialized Then
                Return True
            Else
                Select Case propertyName
                    Case _ValuationMethodProperty.Name
                        Return Not Me.CurrencyDetails.IsBaseCurrency
                    Case _ExchangeRateProperty.Name
                        Return Me.ValuationMethod = Enumerations.CurrencyValuationMethod.CustomExchangeRate
                    Case Else
                        Return MyBase.CanWriteProperty(propertyName)
                End Select
            End If

        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' A Currency change reloads details. The dependent-property link then runs the
            ' ValuationMethod rules too, so UpdateExchangeRate reads the fresh details rather than
            ' the old ones.
            ValidationRules.AddRule(Of ProjectActualVsBudgetReportPlatform)( _
                   AddressOf UpdateCurrencyDetails, _
                   _CurrencyProperty)
            ValidationRules.AddRule(Of ProjectActualVsBudgetReportPlatform)( _
                    AddressOf UpdateExchangeRate, _
                    _ValuationMethodProperty)
            ValidationRules.AddDependentProperty(_CurrencyProperty, _ValuationMethodProperty)
        End Sub

        ''' <summary>
        ''' Always returns True, so it never marks the object invalid and only refreshes state.
        ''' LoadProperty sets values without re-running rules, and a base currency is forced to
        ''' Average.
        ''' </summary>
        Private Shared Function UpdateCurrencyDetails(target As ProjectActualVsBudgetReportPlatform, e As RuleArgs) As Boolean
            target.LoadProperty(_CurrencyDetailsProperty, _
                Platform.Common.CurrencyDetailInfo.GetObject(target.Currency))
            If target.CurrencyDetails.IsBaseCurrency Then _
                target.LoadProperty(_ValuationMethodProperty, Enumerations.CurrencyValuationMethod.Average)
            Return True
        End Function

        ''' <summary>
        ''' Example: switching Currency to a non-base currency while Sell is chosen runs
        ''' UpdateCurrencyDetails, and then this rule loads that currency's SellRate into
        ''' ExchangeRate. A value not handled by the Select leaves ExchRate at zero before it is
        ''' loaded.
        ''' </summary>
        Private Shared Function UpdateExchangeRate(target As ProjectActualVsBudgetReportPlatform, e As RuleArgs) As Boolean
            Dim ExchRate As Decimal
            Select Case target.ValuationMethod
                Case Enumerations.CurrencyValuationMethod.Average _
                    : ExchRate = target.CurrencyDetails.AverageRate
                Case Enumerations.CurrencyValuationMethod.Buy _
                    : ExchRate = target.CurrencyDetails.BuyRate
                Case Enumerations.CurrencyValuationMethod.Sell _
                    : ExchRate = target.CurrencyDetails.SellRate
                ' A custom rate returns before LoadProperty so the user's entered ExchangeRate is
                ' kept.
                Case Enumerations.CurrencyValuationMethod.CustomExchangeRate _
                    : Return True
            End Select
            target.LoadProperty(_ExchangeRateProperty, ExchRate)
            Return True
        End Function

#End Region

#Region " Invariants "

        Public Sub New()
            LoadProperty(_GroupByProperty, ProjectActualVsBudgetReportGroupBy.CostCentre)
            LoadProperty(_SortByProperty, ProjectActualVsBudgetReportSortBy.Code)
            LoadProperty(_IncludeZeroRecordsProperty, True)
            LoadProperty(_IncludeSubProjectsProperty, False)
            ' The default currency is the base currency, whose details lead UpdateCurrencyDetails
            ' to force Average.
            LoadProperty(_CurrencyProperty, Platform.Common.CurrencyDetailInfo.GetBaseCurrency.Id)
            LoadProperty(_ValuationMethodProperty, Enumerations.CurrencyValuationMethod.Average)
            LoadProperty(_ExchangeRateProperty, CurrencyDetails.AverageRate)
            ValidationRules.CheckRules()
        End Sub

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ProjectActualVsBudgetReportPlatform
            ' Passes the report name "Project Actual vs Budget" and the caller's template to the
            ' base GetObject.
            Return GetObject("Project Actual vs Budget", defaultTemplate)
        End Function

#End Region

#Region " Data Methods "

        ' Provide the runtime application with the necessary information
        '  to populate the report parameters 
        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)

            Dim Params As Dictionary(Of String, Object) = MyBase.GetParameters
            ' The currency is sent as a report parameter because GetReportData does not pass it to
            ' the procedure. Add throws if the base already holds "CurrencyId".
            Params.Add("CurrencyId", Me.Currency)

            Return Params

        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = _
                ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[JobProjectActualVsBudget]")
                    ' GroupBy and SortBy are not sent to the procedure. Only the project filter
                    ' and the two flags below shape the returned rows.
                    cmd.Parameters.AddWithValue("@ProjectId", Me.ProjectId)
                    cmd.Parameters.AddWithValue("@IncludeSubProjects", Me.IncludeSubProjects)
                    cmd.Parameters.AddWithValue("@IncludeZeroRecords", Me.IncludeZeroRecords)

                    ' The names are given to the procedure's three result sets in the order they
                    ' are returned.
                    Return LoadDataSet(cmd, New String() {"Company", "ActualVsBudget", "ProjectTable"})
                End Using
            End Using

        End Function

#End Region

    End Class
End Namespace
