' Holds the filter and sort choices for a fixed-asset listing report and turns them into one call
' to the [rpt].[FixedAssetList] stored procedure. Each choice is a CSLA managed property whose
' ReportParameter attribute names the editor control, its category and position, and, for list
' filters, a SQL template that turns selected IDs into a comma-separated list of codes. The
' constructor seeds every filter and runs the rules, so a new object is ready without further
' setup. GetReport builds the object through the inherited GetObject. GetReportData then sends
' each list filter as a table parameter and each flag as a plain value, and returns the loaded
' DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.FixedAssets

''' <summary>
''' Serializable because CSLA business objects are copied by serialization when they cross the data
''' portal or are cloned.
''' </summary>
<Serializable()> _
Public Class FixedAssetsReportPlatform
	Inherits ReportingBusinessBase(Of FixedAssetsReportPlatform)

#Region " Business Methods "

	Private Shared ReadOnly _FixedAssetIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssetId)
	Public Property FixedAssetId() As String
		Get
			Return GetProperty(_FixedAssetIdProperty)
		End Get
		Set(ByVal value As String)
			SetProperty(_FixedAssetIdProperty, value)
		End Set
	End Property

#End Region

#Region "Report Parameters"

	Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of FixedAssetsReportSortOrder) = RegisterProperty(Of FixedAssetsReportSortOrder)(Function(c) c.SortOrder)
	''' <summary>
	''' Passing the enum type lets the lookup editor list the FixedAssetsReportSortOrder members.
	''' The trailing 0 and 1 on the two sorting parameters run in declaration order.
	''' </summary>
	<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(FixedAssetsReportSortOrder), 0)>
	Public Property SortOrder() As FixedAssetsReportSortOrder
		Get
			Return GetProperty(_SortOrderProperty)
		End Get
		Set
			SetProperty(_SortOrderProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _GroupOrderProperty As PropertyInfo(Of FixedAssetsReportGroupOrder) = RegisterProperty(Of FixedAssetsReportGroupOrder)(Function(c) c.GroupOrder)
	<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookupEdit", ParameterControlCategory.Sorting, GetType(FixedAssetsReportGroupOrder), 1)>
	Public Property GroupOrder() As FixedAssetsReportGroupOrder
		Get
			Return GetProperty(_GroupOrderProperty)
		End Get
		Set
			SetProperty(_GroupOrderProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
	''' <summary>
	''' The {0} slot takes the selected IDs. COALESCE yields an empty string for the first row, so
	''' no leading comma appears. For example, IDs "3,7" with codes A and B give "A,B". The result
	''' is held in NVARCHAR(255), so longer code lists are cut off.
	''' </summary>
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
	Public Property SortCodes() As String
		Get
			Return GetProperty(_SortCodesProperty)
		End Get
		Set
			SetProperty(_SortCodesProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _DepreciationBooksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepreciationBooks)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.DepreciationBookCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[DepreciationBook] WHERE [DepreciationBookId] IN ({0}); SELECT @Output")>
	Public Property DepreciationBooks() As String
		Get
			Return GetProperty(_DepreciationBooksProperty)
		End Get
		Set
			SetProperty(_DepreciationBooksProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
	''' <summary>
	''' Groups is the only filter here carrying ReportRequired.
	''' </summary>
	<ReportRequired()>
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAssetGroup] WHERE [FixedAssetGroupId] IN ({0});SELECT @Output")>
	Public Property Groups() As String
		Get
			Return GetProperty(_GroupsProperty)
		End Get
		Set
			SetProperty(_GroupsProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _CustodiansProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Custodians)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustodianCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[Custodian] WHERE [CustodianId] IN ({0}); SELECT @Output")>
	Public Property Custodians() As String
		Get
			Return GetProperty(_CustodiansProperty)
		End Get
		Set
			SetProperty(_CustodiansProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @OutPut NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[Location] WHERE [LocationId] IN ({0}); SELECT @Output")>
	Public Property Locations() As String
		Get
			Return GetProperty(_LocationsProperty)
		End Get
		Set
			SetProperty(_LocationsProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _AssetTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetTypes)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AssetTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [FA].[AssetType] WHERE [AssetTypeId] IN ({0});SELECT @Output")>
	Public Property AssetTypes() As String
		Get
			Return GetProperty(_AssetTypesProperty)
		End Get
		Set
			SetProperty(_AssetTypesProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _AssetConditionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetConditions)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AssetConditionCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[AssetCondition] WHERE [AssetConditionId] IN ({0}); SELECT @Output")>
	Public Property AssetConditions() As String
		Get
			Return GetProperty(_AssetConditionsProperty)
		End Get
		Set
			SetProperty(_AssetConditionsProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _PropertyTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PropertyTypes)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.PropertyTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [FA].[PropertyType] WHERE [PropertyTypeId] IN ({0});SELECT @Output")>
	Public Property PropertyTypes() As String
		Get
			Return GetProperty(_PropertyTypesProperty)
		End Get
		Set
			SetProperty(_PropertyTypesProperty, value)
		End Set
	End Property

	''' <summary>
	''' The second argument is the friendly name CSLA uses for this property in messages and
	''' display, in place of the property name.
	''' </summary>
	Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive, "Include Inactive Accounts")
	''' <summary>
	''' Flags need no code-lookup template because their value is shown as is. Their positions 8 and
	''' 9 follow the eight list filters numbered 0 to 7.
	''' </summary>
	<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8)>
	Public Property IncludeInactive() As Boolean
		Get
			Return GetProperty(_IncludeInactiveProperty)
		End Get
		Set
			SetProperty(_IncludeInactiveProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _IncludeUnderMaintenanceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeUnderMaintenance)
	<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9)>
	Public Property IncludeUnderMaintenance() As Boolean
		Get
			Return GetProperty(_IncludeUnderMaintenanceProperty)
		End Get
		Set
			SetProperty(_IncludeUnderMaintenanceProperty, value)
		End Set
	End Property

#End Region

#Region "Properties"

	Public Overrides WriteOnly Property SourceList() As String
		Set
			FixedAssetId = Value
		End Set
	End Property

#End Region

#Region "Constructors"

	''' <summary>
	''' LoadProperty sets values without raising property-changed or running rules, so every filter
	''' starts at "-2" and both flags start at False without marking the object dirty.
	''' </summary>
	Public Sub New()

		'Load Initial Values
		LoadProperty(_SortCodesProperty, "-2")
		LoadProperty(_DepreciationBooksProperty, "-2")
		LoadProperty(_GroupsProperty, "-2")
		LoadProperty(_CustodiansProperty, "-2")
		LoadProperty(_LocationsProperty, "-2")
		LoadProperty(_AssetTypesProperty, "-2")
		LoadProperty(_AssetConditionsProperty, "-2")
		LoadProperty(_PropertyTypesProperty, "-2")
		LoadProperty(_IncludeInactiveProperty, False)
		LoadProperty(_IncludeUnderMaintenanceProperty, False)
		' Neither enum defines 0, so without these loads the sort and group properties would start
		' at a value that matches no member.
		LoadProperty(_SortOrderProperty, FixedAssetsReportSortOrder.Code)
		LoadProperty(_GroupOrderProperty, FixedAssetsReportGroupOrder.None)

		'Force Validation Rules and Properties to be checked and assigned on load
		DataPortal_Create()
		' Because LoadProperty skipped the rules, they are checked here explicitly after
		' DataPortal_Create has run on this instance. That way the object's broken-rule state
		' reflects the loaded defaults.
		ValidationRules.CheckRules()

	End Sub

#End Region

#Region "Factory Methods"

	''' <summary>
	''' Typed factory that returns the inherited GetObject result for the "Fixed Assets" report with
	''' the caller's template.
	''' </summary>
	Public Shared Function GetReport(ByVal defaultTemplate As String) As FixedAssetsReportPlatform
		Return GetObject("Fixed Assets", defaultTemplate)
	End Function

#End Region

#Region "Retrieval Methods - Fetch Data"

	''' <summary>
	''' Populate report with data
	''' </summary>
	''' <returns>Dataset full of data for the report</returns>
	Public Overrides Function GetReportData() As DataSet

		GetReportData = Nothing

		' The Using blocks dispose the command and then the connection manager after LoadDataSet
		' has produced the return value, even if it throws.
		Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

			Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[FixedAssetList]")

				'Parameters passed into report (based on filters used)
				cmd.Parameters.AddTableParameter("@FixedAssetId", FixedAssetId)
				' Each parameter name must match the stored procedure's parameter. The property
				' strings, including the "-2" defaults, are passed unchanged to AddTableParameter.
				cmd.Parameters.AddTableParameter("@DepreciationBookId", DepreciationBooks)
				cmd.Parameters.AddTableParameter("@GroupId", Groups)
				cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
				cmd.Parameters.AddTableParameter("@CustodianId", Custodians)
				cmd.Parameters.AddTableParameter("@LocationId", Locations)
				cmd.Parameters.AddTableParameter("@AssetTypeId", AssetTypes)
				cmd.Parameters.AddTableParameter("@AssetConditionId", AssetConditions)
				cmd.Parameters.AddTableParameter("@PropertyTypeId", PropertyTypes)
				' AddWithValue infers the SQL type from the Boolean, so these go as bit values.
				cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
				cmd.Parameters.AddWithValue("@IncludeUnderMaintenance", IncludeUnderMaintenance)

				'Define names for each table
				Return LoadDataSet(cmd, "Company", "FixedAsset", "DepreciationBookTable", "InsuranceTable")

			End Using

		End Using

	End Function

#End Region

#Region "Supporting Objects"

	''' <summary>
	''' Numbering starts at 1. Stored or passed values are these integers, so renumbering changes
	''' what existing selections mean.
	''' </summary>
	Public Enum FixedAssetsReportSortOrder
		Code = 1
		Group = 2
		SortCode = 3
		Description = 4
	End Enum

	''' <summary>
	''' None is the constructor's default grouping. The other members mirror filter dimensions that
	''' the procedure also receives.
	''' </summary>
	Public Enum FixedAssetsReportGroupOrder
		None = 1
		SortCode = 2
		Group = 3
		Custodian = 4
		Location = 5
		AssetType = 6
		PropertyType = 7
	End Enum

#End Region

End Class

End Namespace
