' Holds the filter and sort choices for the fixed-asset transaction history report and runs its
' stored procedure with them. Each property is registered with CSLA and carries ReportParameter
' attributes that tell the reporting UI which editor to show and in which category. For the
' id-list filters, the attribute also gives a SQL template that turns the chosen ids into a
' comma-joined list of codes. The constructor loads defaults and runs validation, and the
' financial date-range rules tie StartDate and EndDate to PeriodChoice. CanWriteProperty lets the
' dates be edited only when PeriodChoice is Custom, and GetReportData sends the filters to
' [rpt].[FixedAssetTransactionHistory] and loads three named tables.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.FixedAssets

    ''' <summary>
    ''' Fixed Assets Transaction History Report Platform
    ''' </summary>
    <Serializable>
    Public Class TransactionHistoryReportPlatform
        Inherits ReportingBusinessBase(Of TransactionHistoryReportPlatform)
        Implements IDateRange


#Region "Properties & Enum"

        ''' <summary>
        ''' Offered to the user through an EnumerationLookUpEdit in the Sorting category; SortBy is
        ''' not among the parameters GetReportData sends to the procedure.
        ''' </summary>
        Public Enum TransactionHistoryReportSortBy
            Code = 1
            Description = 2
        End Enum

        ''' <summary>
        ''' GroupBy defaults to None in the constructor and, like SortBy, is not passed to the
        ''' stored procedure.
        ''' </summary>
        Public Enum TransactionHistoryReportGroupBy
            None = 1
            Group = 2
            SortCode = 3
            AssetType = 4
            PropertyType = 5
        End Enum

        ''' <summary>
        ''' RegisterProperty takes the property name from the lambda, and GetProperty and
        ''' SetProperty go through this PropertyInfo so that CSLA write checks and rules run on each
        ''' assignment.
        ''' </summary>
        Shared SortByProperty As PropertyInfo(Of TransactionHistoryReportSortBy) = RegisterProperty(Of TransactionHistoryReportSortBy)(Function(c) c.SortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportSortBy))>
        Public Property SortBy() As TransactionHistoryReportSortBy
            Get
                Return GetProperty(SortByProperty)
            End Get
            Set(ByVal value As TransactionHistoryReportSortBy)
                SetProperty(SortByProperty, value)
            End Set
        End Property

        Shared GroupByProperty As PropertyInfo(Of TransactionHistoryReportGroupBy) = RegisterProperty(Of TransactionHistoryReportGroupBy)(Function(c) c.GroupBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportGroupBy), 1)>
        Public Property GroupBy() As TransactionHistoryReportGroupBy
            Get
                Return GetProperty(GroupByProperty)
            End Get
            Set(ByVal value As TransactionHistoryReportGroupBy)
                SetProperty(GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PeriodChoice drives the date-range rules: any choice other than Custom makes StartDate
        ''' and EndDate unwritable through CanWriteProperty.
        ''' </summary>
        Shared PeriodChoicePropery As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(FinancialPeriodAndDateChoice), 0)>
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(PeriodChoicePropery)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(PeriodChoicePropery, value)
            End Set
        End Property

        ''' <summary>
        ''' StartDate and EndDate carry no ReportParameter attribute, so they are not listed as
        ''' editors of their own here.
        ''' </summary>
        Shared StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(StartDateProperty, value)
            End Set
        End Property

        Shared EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The value is a comma-separated id list substituted into {0} of the attribute's SQL. For
        ''' example, "5,7" selects the Code of assets 5 and 7, and COALESCE joins them as
        ''' "code5,code7" in an NVARCHAR(255).
        ''' </summary>
        Shared FixedAssetsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssets)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetCheckedComboBoxEdit", ParameterControlCategory.Filtering,
            3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAsset] WHERE [FixedAssetId] IN ({0});SELECT @Output")>
        Public Property FixedAssets() As String
            Get
                Return GetProperty(FixedAssetsProperty)
            End Get
            Set(value As String)
                SetProperty(FixedAssetsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Same id-list format as FixedAssets, resolved against [fa].[FixedAssetGroup];
        ''' ReportRequired appears on FixedAssets, Groups and SortCodes but not on AssetTypes or
        ''' PropertyTypes.
        ''' </summary>
        Shared GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering,
            4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAssetGroup] WHERE [FixedAssetGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(GroupsProperty)
            End Get
            Set(value As String)
                SetProperty(GroupsProperty, value)
            End Set
        End Property

        Shared AssetTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetTypes)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AssetTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering,
            5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [FA].[AssetType] WHERE [AssetTypeId] IN ({0});SELECT @Output")>
        Public Property AssetTypes() As String
            Get
                Return GetProperty(AssetTypesProperty)
            End Get
            Set(value As String)
                SetProperty(AssetTypesProperty, value)
            End Set
        End Property

        Shared PropertyTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PropertyTypes)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.PropertyTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering,
            6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [FA].[PropertyType] WHERE [PropertyTypeId] IN ({0});SELECT @Output")>
        Public Property PropertyTypes() As String
            Get
                Return GetProperty(PropertyTypesProperty)
            End Get
            Set(value As String)
                SetProperty(PropertyTypesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Id list resolved against [cm].[SortCode] instead of a [fa] table, unlike the other
        ''' filters.
        ''' </summary>
        Shared SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering,
            7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes() As String
            Get
                Return GetProperty(SortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(SortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' VB names are case-insensitive, so the IncludeInactiveProperty used in the getter and
        ''' setter is this same field.
        ''' </summary>
        Shared IncludeInActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(IncludeInactiveProperty, value)
            End Set
        End Property

        Shared IncludeOnlyWithTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9)>
        Public Property IncludeOnlyWithTransactions() As Boolean
            Get
                Return GetProperty(IncludeOnlyWithTransactionsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(IncludeOnlyWithTransactionsProperty, value)
            End Set
        End Property

#End Region

#Region "Custom Property Codes"

        ''' <summary>
        ''' Write-only hook from the base class that simply overwrites the FixedAssets filter with
        ''' the given list.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set
                FixedAssets = Value
            End Set
        End Property

        ''' <summary>
        ''' This override is how the date fields become unwritable when PeriodChoice is not Custom.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' When IsSerialized is true, every property is writable regardless of PeriodChoice.
            If IsSerialized Then Return True

            Select Case propertyName
                Case StartDateProperty.Name, EndDateProperty.Name
                    ' Example: with PeriodChoice at its default CurrentPeriod, writing StartDate
                    ' returns False here; after switching to Custom, the check falls through to
                    ' the base rules.
                    If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False
            End Select
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules

                'Add any Date Range Rules
                Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of TransactionHistoryReportPlatform)(ValidationRules,
                    StartDateProperty, EndDateProperty, PeriodChoicePropery, AddressOf UpdatePeriodChoice)

            End With

        End Sub

        ''' <summary>
        ''' Rule callback that wraps the shared FinancialPeriodAndDateChoiceChange in
        ''' BypassPropertyChecks, so the dates can be set even while CanWriteProperty refuses them
        ''' for a non-Custom choice; the Using block restores the checks after the return.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As TransactionHistoryReportPlatform, e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' LoadProperty assigns the defaults without running rules or write checks, so the dates
        ''' can be filled later even though CurrentPeriod makes them unwritable.
        ''' </summary>
        Public Sub New()
            ' Each id-list filter starts as "-2", the same value for all five lists.
            LoadProperty(FixedAssetsProperty, "-2")
            LoadProperty(GroupsProperty, "-2")
            LoadProperty(AssetTypesProperty, "-2")
            LoadProperty(PropertyTypesProperty, "-2")
            LoadProperty(SortCodesProperty, "-2")
            LoadProperty(SortByProperty, TransactionHistoryReportSortBy.Code)
            LoadProperty(GroupByProperty, TransactionHistoryReportGroupBy.None)
            LoadProperty(PeriodChoicePropery, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(IncludeInActiveProperty, False)
            LoadProperty(IncludeOnlyWithTransactionsProperty, True)
            ' Runs the rules tied to PeriodChoice first, including UpdatePeriodChoice, and then
            ' all rules, so the broken-rule state reflects the loaded defaults.
            ValidationRules.CheckRules(PeriodChoicePropery)
            ValidationRules.CheckRules()
        End Sub

        Public Shared Function GetReport(defaultTemplate As String) As TransactionHistoryReportPlatform
            ' Delegates to the base GetObject with the report's display name and the caller's
            ' template.
            Return GetObject("Transaction History", defaultTemplate)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Runs the stored procedure on a platform company connection and returns its results as a
        ''' DataSet.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[FixedAssetTransactionHistory]")
                    ' The five id-list strings are added as table parameters, and the dates and
                    ' flags as plain values; the names must match the parameters of
                    ' [rpt].[FixedAssetTransactionHistory].
                    cmd.Parameters.AddTableParameter("@FixedAssetId", FixedAssets)
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@AssetTypeId", AssetTypes)
                    cmd.Parameters.AddTableParameter("@PropertyTypeId", PropertyTypes)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    cmd.Parameters.AddWithValue("@IncludeOnlyTransactions", IncludeOnlyWithTransactions)
                    ' The three names are handed to LoadDataSet for the procedure's result tables;
                    ' both connection and command are disposed after the DataSet is returned.
                    Return LoadDataSet(cmd, "Company", "FixedAsset", "TransactionsTable")
                End Using
            End Using

        End Function

#End Region

    End Class

End Namespace
