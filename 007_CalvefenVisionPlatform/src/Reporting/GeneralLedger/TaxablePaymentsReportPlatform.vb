' Holds the filters for a taxable payments report and passes them to a stored procedure: a date
' range chosen by period, tax codes, and included and amended supplier lists. The constructor
' loads defaults, calls DataPortal_Create, then runs the period-choice rule ahead of a full rule
' check. The shared financial date range rules tie StartDate and EndDate to PeriodChoice, with
' UpdatePeriodChoice as the handler for choice changes. CanWriteProperty keeps the dates read-only
' unless the choice is Custom.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation


Namespace Reporting.GeneralLedger

    ''' <summary>
    ''' Implements IDateRange so the shared date range rules can work on its period choice and dates
    ''' through that interface.
    ''' </summary>
    <Serializable()> _
    Public Class TaxablePaymentsReportPlatform
        Inherits ReportingBusinessBase(Of TaxablePaymentsReportPlatform)
        Implements IDateRange

#Region " Business Properties and Methods "


#Region " Property Definitions "

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of  FinancialPeriodAndDateChoice) = RegisterProperty(Of  FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Private Shared ReadOnly _TaxCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodes)
        Private Shared ReadOnly _IncludedSuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IncludedSuppliers)
        Private Shared ReadOnly _AmendedSuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AmendedSuppliers)

#End Region

#Region " Public Properties "

        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As  FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The lookup SQL joins the Code of every tax code id listed in {0} into one
        ''' comma-separated string.
        ''' </summary>
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TaxCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[TaxCode] WHERE [TaxCodeId] IN ({0});SELECT @Output")>
        Public Property TaxCodes() As String
            Get
                Return GetProperty(_TaxCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TaxCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Filter parameter for Report
        ''' </summary>
        Public Property IncludedSuppliers() As String
            Get
                Return GetProperty(_IncludedSuppliersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IncludedSuppliersProperty, value)
            End Set
        End Property

        Public Property AmendedSuppliers() As String
            Get
                Return GetProperty(_AmendedSuppliersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AmendedSuppliersProperty, value)
            End Set
        End Property

#End Region

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' While serialized, every property is writable. Otherwise StartDate and EndDate are
            ' refused unless PeriodChoice is Custom, and every other name falls through to the
            ' base check.
            If Me.IsSerialized Then
                Return True
            Else
                If propertyName.Equals(_StartDateProperty.Name) OrElse propertyName.Equals(_EndDateProperty.Name) Then
                    If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                        Return False
                    End If
                End If
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region "Business Rules"
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            Dim rules As ValidationRules = ValidationRules
            ' Registers the shared financial date range rules on the two dates and PeriodChoice,
            ' passing UpdatePeriodChoice as the period-choice handler.
            Calvefen.Vision.Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of TaxablePaymentsReportPlatform)(rules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
        End Sub

        ''' <summary>
        ''' BypassPropertyChecks lets the shared rule write StartDate and EndDate, if it sets them,
        ''' even though CanWriteProperty refuses both unless PeriodChoice is Custom.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As TaxablePaymentsReportPlatform, e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return Calvefen.Vision.Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region


        Public Overloads Shared Function GetReport(ByVal defaultTemplate As String) As TaxablePaymentsReportPlatform
            Return GetObject("Taxable Payments", defaultTemplate)
        End Function

        Public Sub New()
            MyBase.New()
            ' Defaults use LoadProperty, so no rule or write check runs yet. TaxCodes starts at
            ' "-2" and the period choice at CurrentYear.
            Me.LoadProperty(_TaxCodesProperty, "-2")
            Me.LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentYear)


            ' DataPortal_Create runs after these defaults and before any rule check, so it sees
            ' the loaded values.
            Me.DataPortal_Create()

            ' Runs the period-choice rule on its own first, then every rule in the full pass
            ' below.
            Me.ValidationRules.CheckRules(_PeriodChoiceProperty)

            Me.ValidationRules.CheckRules()
        End Sub

        Public Overrides Function GetReportData() As System.Data.DataSet
            Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(mgr.Connection(), "[rpt].[TaxablePayments]")
                    ' Dates go in as plain values, while the three list strings go in as table
                    ' parameters. For example, IncludedSuppliers becomes @SupplierId. The results
                    ' are loaded as Company, SupplierExpanded and TaxablePayments.
                    cmd.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", Me.EndDate)
                    cmd.Parameters.AddTableParameter("@TaxCodeId", Me.TaxCodes)
                    cmd.Parameters.AddTableParameter("@SupplierId", Me.IncludedSuppliers)
                    cmd.Parameters.AddTableParameter("@AmendedSuppliersId", Me.AmendedSuppliers)
                    Return LoadDataSet(cmd, "Company", "SupplierExpanded", "TaxablePayments")
                End Using
            End Using
        End Function

    End Class

End Namespace
