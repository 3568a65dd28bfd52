' Holds the filter and sort criteria for a customer list report and turns them into one call to
' the customer list stored procedure. The constructor fills every group-style filter with "-2",
' sets the sort order to Code and runs validation, so a new instance starts out checked. Groups,
' sort codes, industries and territories each carry a ReportParameter attribute naming an editor
' control and an SQL lookup. CustomerId has no such attribute and is normally filled through
' SourceList. GetReportData reads all of the criteria at call time and passes each one to the
' procedure.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Debtors

    <Serializable()> Public Class CustomersReportPlatform : Inherits ReportingBusinessBase(Of CustomersReportPlatform)


#Region " Business Methods "

        ''' <summary>
        ''' Values start at 1, so 0 is not a member of the enumeration; Code is the value the
        ''' constructor sets as the default.
        ''' </summary>
        Public Enum CustomersReportSortOrder
            Code = 1
            [Group] = 2
            [SortCode] = 3
            [Name] = 4
        End Enum

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Initialise a new object
        ''' </summary>
        Public Sub New()
            ' Each filter string starts as "-2" and is later passed unchanged to AddTableParameter
            ' in GetReportData, so a report run without touching the filters sends these defaults.
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            LoadProperty(_IncludeInactiveProperty, False)
            LoadProperty(_SortOrderProperty, CustomersReportSortOrder.Code)
            ' Runs after the defaults are loaded so that creation and the rule check below work on
            ' populated criteria rather than empty strings.
            MyBase.DataPortal_Create()
            ' Checking rules here means the validity state already reflects the default values
            ' before any caller edits a property.
            MyBase.ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Properties and Methods ( Data Portal ) "

#Region " Criteria Properties "

        Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerId)
        Public Property CustomerId() As String
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomerIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        ''' <summary>
        ''' The lookup SQL substitutes the selected ids for {0} and uses COALESCE to join the
        ''' matching codes with commas; for example, ids 3,7 whose codes are A and B yield "A,B",
        ''' because the first row has no leading comma.
        ''' </summary>
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")>
        Public Property Industries() As String
            Get
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IndustriesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")>
        Public Property Territories() As String
            Get
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_TerritoriesProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Registered with the display name "Include Inactive Accounts" instead of the bare
        ''' property name.
        ''' </summary>
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive, "Include Inactive Accounts")
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 5)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Write-only entry point that routes an incoming source list into CustomerId, so a list
        ''' supplied from elsewhere narrows the report to those customers.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                CustomerId = value
            End Set
        End Property

#End Region

#Region " Presentation Properties "

        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of CustomersReportSortOrder) = RegisterProperty(Of CustomersReportSortOrder)(Function(c) c.SortOrder)
        ''' <summary>
        ''' The enum type is handed to the lookup editor so it can offer the
        ''' CustomersReportSortOrder values in the Sorting category.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(CustomersReportSortOrder))>
        Public Property SortOrder() As CustomersReportSortOrder
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As CustomersReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Get the criteria object
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As CustomersReportPlatform
            Return GetObject("Customers", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        '''  Loads the criteria's data from the database
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(manager.Connection, "[rpt].[CustomerList]")
                    ' Each string criterion below is sent through AddTableParameter under its own
                    ' parameter name, rather than through AddWithValue like the Boolean flag.
                    command.Parameters.AddTableParameter("@CustomerId", CustomerId)

                    command.Parameters.AddTableParameter("@GroupId", Groups)
                    command.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    command.Parameters.AddTableParameter("@IndustryId", Industries)
                    command.Parameters.AddTableParameter("@TerritoryId", Territories)

                    ' The Boolean is sent as a plain scalar value through AddWithValue.
                    command.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' LoadDataSet receives the names "Company" and "Customer" for the results of
                    ' this call.
                    Return LoadDataSet(command, New String() {"Company", "Customer"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
