' Holds the parameters for a supplier withheld agreement report as CSLA managed properties and
' runs the report's stored procedure with them. Most properties carry ReportParameter attributes
' that name a WinUI control, a category and a position, so the parameter screen can be built from
' the class. The constructor loads defaults and then runs validation, where the shared financial
' date range rules tie PeriodChoice to StartDate and EndDate through UpdatePeriodChoice.
' CanWriteProperty keeps the two dates read-only unless the period choice is Custom. GetReportData
' passes the supplier, sort code and group lists as table parameters, and the tax flag and dates
' as scalars, then loads three named tables.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.License
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Creditors

    ''' <summary>
    ''' Marked Serializable because CSLA business objects are moved by serialization;
    ''' CanWriteProperty checks IsSerialized.
    ''' </summary>
    <Serializable()>
    Public Class WithheldAgreementReportPlatform
        Inherits ReportingBusinessBase(Of WithheldAgreementReportPlatform)
        Implements IDateRange

#Region " Enums "

        ''' <summary>
        ''' Withheld Agreement Groups
        ''' </summary>
        Public Enum WithheldAgreementReportGroupBy

            ''' <summary>
            ''' None is the value the constructor loads for GroupBy.
            ''' </summary>
            None = 0

            SortCode = 1

            GroupCode = 2

            AnalysisCode = 3

        End Enum

        ''' <summary>
        ''' Withheld Agreement Sort Order
        ''' </summary>
        Public Enum WithheldAgreementReportSortBy

            ''' <summary>
            ''' The enum has no zero member, so the constructor loads Code explicitly rather than
            ''' relying on the default value of the field.
            ''' </summary>
            Code = 1

            Name = 2

        End Enum

        ''' <summary>
        ''' Withheld Agreement Types
        ''' </summary>
        Public Enum WithheldAgreementType

            ''' <summary>
            ''' Voluntary is the agreement type the constructor loads by default.
            ''' </summary>
            Voluntary = 1

            Withholding = 2

        End Enum

#End Region

#Region " Properties "

        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of WithheldAgreementReportSortBy) = RegisterProperty(Of WithheldAgreementReportSortBy)(Function(c) c.SortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
        ParameterControlCategory.Sorting, GetType(WithheldAgreementReportSortBy), 0)>
        Public Property SortBy As WithheldAgreementReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As WithheldAgreementReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Group By Property
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of WithheldAgreementReportGroupBy) = RegisterProperty(Of WithheldAgreementReportGroupBy)(Function(c) c.GroupBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
           ParameterControlCategory.Sorting, GetType(WithheldAgreementReportGroupBy), 1)>
        Public Property GroupBy As WithheldAgreementReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As WithheldAgreementReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The Withheld Agreement Type filter
        ''' </summary>
        Private Shared ReadOnly _AgreementTypeProperty As PropertyInfo(Of WithheldAgreementType) = RegisterProperty(Of WithheldAgreementType)(Function(c) c.AgreementType)
        ''' <summary>
        ''' Required here, while Supplier uses ReportRequired, so the two attributes are applied to
        ''' different properties.
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
        ParameterControlCategory.Sorting, GetType(WithheldAgreementType), 2)>
        Public Property AgreementType As WithheldAgreementType
            Get
                Return GetProperty(_AgreementTypeProperty)
            End Get
            Set(value As WithheldAgreementType)
                SetProperty(_AgreementTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Related Financial Year or custom date period
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' Implements IDateRange so the shared date range rules can work on this object; a change
        ''' here can drive what StartDate and EndDate hold.
        ''' </summary>
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Related Start Financial Date
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Related End Financial Date
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Supplier holds an id list, not a single code. The SQL template fills {0} inside IN
        ''' (...), and the COALESCE builds a comma-separated list of matching codes in an
        ''' NVARCHAR(255), e.g. two ids with codes A1 and B2 give 'A1,B2'.
        ''' </summary>
        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Supplier)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")>
        Public Property Supplier As String
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(Value As String)
                SetProperty(_SupplierProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Pass Supplier Sort Code Id List to queries
        ''' </summary>
        Private Shared ReadOnly _SupplierSortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierSortCode)
        ''' <summary>
        ''' Same id-list pattern as Supplier, resolved against [cm].[SortCode] instead of
        ''' [cr].[Supplier].
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SupplierSortCode As String
            Get
                Return GetProperty(_SupplierSortCodeProperty)
            End Get
            Set(Value As String)
                SetProperty(_SupplierSortCodeProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Pass Supplier Group Id List to queries
        ''' </summary>
        Private Shared ReadOnly _SupplierGroupIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierGroupId, "Supplier Group")
        ''' <summary>
        ''' The second argument to RegisterProperty gives the friendly name "Supplier Group".
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output")>
        Public Property SupplierGroupId As String
            Get
                Return GetProperty(_SupplierGroupIdProperty)
            End Get
            Set(Value As String)
                SetProperty(_SupplierGroupIdProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The field and the property names are swapped compared with the other properties: the
        ''' field lacks the Property suffix and the public property has it. Both are used as they
        ''' stand elsewhere in this class.
        ''' </summary>
        Private Shared ReadOnly _SupplierWithTaxNumberOnly As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SupplierWithTaxNumberOnlyProperty, "Supplier With Tax Number Only")
        <ReportParameter("DevExpress.XtraEditors.CheckEdit",
            ParameterControlCategory.Filtering, 7)>
        Public Property SupplierWithTaxNumberOnlyProperty As Boolean
            Get
                Return GetProperty(_SupplierWithTaxNumberOnly)
            End Get
            Set(Value As Boolean)
                SetProperty(_SupplierWithTaxNumberOnly, Value)
            End Set
        End Property

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' If IsSerialized is true, every property may be written before any other check runs.
        ''' Otherwise only StartDate and EndDate get the extra check, and all other properties defer
        ''' to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If Me.IsSerialized Then Return True

            If propertyName = _StartDateProperty.Name OrElse
                propertyName = _EndDateProperty.Name Then

                ' For example, with PeriodChoice at CurrentPeriod a write to StartDate returns
                ' False here. Only Custom lets the dates reach the base check.
                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Add any rules here that are specific to this report.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            ' Base rules are added first, then the shared financial date range rules for this
            ' type.
            MyBase.AddBusinessRules()
            With ValidationRules
                ' Passes both date properties, the period choice property and UpdatePeriodChoice
                ' as the handler used by the shared rules.
                CommonRules.AddFinancialDateRangeRules(Of WithheldAgreementReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With

        End Sub

        ''' <summary>
        ''' Runs the shared period-change rule inside BypassPropertyChecks. Any property writes that
        ''' rule makes therefore skip the normal write checks, which matters because
        ''' CanWriteProperty would refuse the dates while PeriodChoice is not Custom.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As WithheldAgreementReportPlatform, e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

        Public Shared Function GetReport(defaultTemplate As String) As WithheldAgreementReportPlatform
            ' Passes the fixed report name "Withheld Agreement" with the caller's template to
            ' GetObject.
            Return GetObject("Withheld Agreement", defaultTemplate)
        End Function

#End Region

#Region " Constructor "

        Public Sub New()

            ' Defaults are loaded with LoadProperty, so they are set without going through
            ' SetProperty.
            LoadProperty(_SortByProperty, WithheldAgreementReportSortBy.Code)
            LoadProperty(_GroupByProperty, WithheldAgreementReportGroupBy.None)
            LoadProperty(_AgreementTypeProperty, WithheldAgreementType.Voluntary)

            ' The supplier filters are strings because they carry id lists, so the "all" marker is
            ' the text "-2" rather than a number.
            LoadProperty(_SupplierProperty, "-2") ' Minus number to indicate All
            LoadProperty(_SupplierGroupIdProperty, "-2") ' Minus number to indicate All
            LoadProperty(_SupplierSortCodeProperty, "-2") ' Minus number to indicate All

            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_SupplierWithTaxNumberOnly, True)

            ' Rules for PeriodChoice run first, so its rule can act on the CurrentPeriod default
            ' before the full CheckRules pass validates every property, including the dates.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()

        End Sub

#End Region

#Region " Data Access & Retrieval "

        Public Overrides Function GetReportData() As DataSet
            ' The Using blocks dispose the connection manager and the command even when loading
            ' fails.
            Using mgr As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[SupplierWithheldAgreement]")
                    ' Each id-list string, including a "-2" default, goes into a table parameter
                    ' as it stands, with no parsing in this class.
                    command.Parameters.AddTableParameter("@SupplierId", Me.Supplier)
                    command.Parameters.AddTableParameter("@SupplierSortCodeId", Me.SupplierSortCode)
                    command.Parameters.AddTableParameter("@SupplierGroupId", Me.SupplierGroupId)

                    ' The tax flag and the two dates are sent as plain scalar parameters. The
                    ' dates may have been set by the period rules rather than typed in.
                    command.Parameters.AddWithValue("@SupplierWithTaxNumberOnly", SupplierWithTaxNumberOnlyProperty)
                    command.Parameters.AddWithValue("@StartDate", StartDate)
                    command.Parameters.AddWithValue("@EndDate", EndDate)

                    ' The three table names are passed in this order alongside the command, so the
                    ' tables in the returned DataSet carry these names.
                    Return LoadDataSet(command, "Company", "Supplier", "TransactionsTable")
                End Using

            End Using
        End Function

#End Region

    End Class

End Namespace
