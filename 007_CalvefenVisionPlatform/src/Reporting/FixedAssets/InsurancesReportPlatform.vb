' Holds the filter and sort choices for an insurance listing report and turns them into one call
' to the [rpt].[Insurances] stored procedure. Choices are CSLA managed properties, and their
' ReportParameter attributes tell the parameter UI which editor to use, its order, and how to turn
' selected IDs into codes. The constructor seeds defaults and checks rules. GetReport builds the
' object, and GetReportData sends list filters as table parameters and three flags as plain
' values, returning the loaded DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets

''' <summary>
''' Serializable so CSLA can move or clone the object by serialization.
''' </summary>
<Serializable()> _
Public Class InsurancesReportPlatform
	Inherits ReportingBusinessBase(Of InsurancesReportPlatform)

#Region " Business Methods "

	Private Shared ReadOnly _InsuranceIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InsuranceId)
	Public Property InsuranceId() As String
		Get
			Return GetProperty(_InsuranceIdProperty)
		End Get
		Set(ByVal value As String)
			SetProperty(_InsuranceIdProperty, value)
		End Set
	End Property

#End Region

#Region "Report Parameters"

	Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of InsurancesReportSortOrder) = RegisterProperty(Of InsurancesReportSortOrder)(Function(c) c.SortOrder)
	''' <summary>
	''' The enum type lets the lookup editor list the InsurancesReportSortOrder members. This is the
	''' only sorting parameter here.
	''' </summary>
	<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(InsurancesReportSortOrder), 0)>
	Public Property SortOrder() As InsurancesReportSortOrder
		Get
			Return GetProperty(_SortOrderProperty)
		End Get
		Set
			SetProperty(_SortOrderProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _InsuranceTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InsuranceTypes)
	''' <summary>
	''' The template's {0} receives the selected IDs. Matching rows' codes are joined with commas,
	''' for example IDs "4,9" with codes X and Y giving "X,Y". The result is limited to 255
	''' characters by the NVARCHAR variable.
	''' </summary>
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.InsuranceTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[InsuranceType] WHERE [InsuranceTypeId] IN ({0}); SELECT @Output")>
	Public Property InsuranceTypes() As String
		Get
			Return GetProperty(_InsuranceTypesProperty)
		End Get
		Set
			SetProperty(_InsuranceTypesProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _FixedAssetsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssets)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAsset] WHERE [FixedAssetId] IN ({0});SELECT @Output")>
	Public Property FixedAssets() As String
		Get
			Return GetProperty(_FixedAssetsProperty)
		End Get
		Set
			SetProperty(_FixedAssetsProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _FixedAssetGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssetGroups)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAssetGroup] WHERE [FixedAssetGroupId] IN ({0});SELECT @Output")>
	Public Property FixedAssetGroups() As String
		Get
			Return GetProperty(_FixedAssetGroupsProperty)
		End Get
		Set
			SetProperty(_FixedAssetGroupsProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _AssetTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetTypes)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AssetTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [FA].[AssetType] WHERE [AssetTypeId] IN ({0});SELECT @Output")>
	Public Property AssetTypes() As String
		Get
			Return GetProperty(_AssetTypesProperty)
		End Get
		Set
			SetProperty(_AssetTypesProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _PropertyTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PropertyTypes)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.PropertyTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [FA].[PropertyType] WHERE [PropertyTypeId] IN ({0});SELECT @Output")>
	Public Property PropertyTypes() As String
		Get
			Return GetProperty(_PropertyTypesProperty)
		End Get
		Set
			SetProperty(_PropertyTypesProperty, value)
		End Set
	End Property

	''' <summary>
	''' The friendly name supplies the display text CSLA uses for this property.
	''' </summary>
	Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive, "Include Inactive Accounts")
	<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 5)>
	Public Property IncludeInactive() As Boolean
		Get
			Return GetProperty(_IncludeInactiveProperty)
		End Get
		Set
			SetProperty(_IncludeInactiveProperty, value)
		End Set
	End Property

	''' <summary>
	''' This flag and the next both start False in the constructor and go to the procedure as
	''' separate bit parameters.
	''' </summary>
	Private Shared ReadOnly _ShowInsuredAssetsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowInsuredAssets)
	<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 6)>
	Public Property ShowInsuredAssets() As Boolean
		Get
			Return GetProperty(_ShowInsuredAssetsProperty)
		End Get
		Set
			SetProperty(_ShowInsuredAssetsProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _ShowInsurancesWithoutAssetsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowInsurancesWithoutAssets)
	<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)>
	Public Property ShowInsurancesWithoutAssets() As Boolean
		Get
			Return GetProperty(_ShowInsurancesWithoutAssetsProperty)
		End Get
		Set
			SetProperty(_ShowInsurancesWithoutAssetsProperty, value)
		End Set
	End Property

#End Region

#Region "Properties"

	Public Overrides WriteOnly Property SourceList() As String
		Set(ByVal Value As String)
			InsuranceId = Value
		End Set
	End Property

#End Region

#Region "Constructors"

	''' <summary>
	''' LoadProperty seeds values without triggering rules or dirty tracking. Sort starts at Code,
	''' each list filter at "-2" and all three flags at False.
	''' </summary>
	Public Sub New()

		'Load Initial Values
		LoadProperty(_SortOrderProperty, InsurancesReportSortOrder.Code)
		LoadProperty(_InsuranceTypesProperty, "-2")
		LoadProperty(_FixedAssetsProperty, "-2")
		LoadProperty(_FixedAssetGroupsProperty, "-2")
		LoadProperty(_AssetTypesProperty, "-2")
		LoadProperty(_PropertyTypesProperty, "-2")
		LoadProperty(_IncludeInactiveProperty, False)
		LoadProperty(_ShowInsuredAssetsProperty, False)
		LoadProperty(_ShowInsurancesWithoutAssetsProperty, False)

		'Force Validation Rules and Properties to be checked and assigned on load
		DataPortal_Create()
		' The rules did not run during the loads above, so they are checked here after
		' DataPortal_Create has been called on this instance.
		ValidationRules.CheckRules()

	End Sub

#End Region

#Region "Factory Methods"

	''' <summary>
	''' Typed factory that returns the inherited GetObject result for the "Insurances" report with
	''' the caller's template.
	''' </summary>
	Public Shared Function GetReport(ByVal defaultTemplate As String) As InsurancesReportPlatform
		Return GetObject("Insurances", defaultTemplate)
	End Function

#End Region

#Region "Retrieval Methods - Fetch Data"

	''' <summary>
	''' Populate report with data
	''' </summary>
	''' <returns>Dataset full of data for the report</returns>
	Public Overrides Function GetReportData() As DataSet

		GetReportData = Nothing
		' Disposal runs command first, then connection manager, once LoadDataSet has returned or
		' thrown.
		Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

			Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[Insurances]")

				'Parameters passed into report (based on filters used)
				cmd.Parameters.AddTableParameter("@InsuranceId", InsuranceId)
				' Parameter names must match those of [rpt].[Insurances]. The property strings are
				' handed unchanged to the AddTableParameter extension.
				cmd.Parameters.AddTableParameter("@InsuranceTypeId", InsuranceTypes)
				cmd.Parameters.AddTableParameter("@FixedAssetId", FixedAssets)
				cmd.Parameters.AddTableParameter("@FixedAssetGroupId", FixedAssetGroups)
				cmd.Parameters.AddTableParameter("@AssetTypeId", AssetTypes)
				cmd.Parameters.AddTableParameter("@PropertyTypeId", PropertyTypes)
				' AddWithValue infers bit from each Boolean.
				cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
				cmd.Parameters.AddWithValue("@ShowInsuredAssets", ShowInsuredAssets)
				cmd.Parameters.AddWithValue("@ShowInsurancesWithoutAssets", ShowInsurancesWithoutAssets)

				'Define names for each table
				Return LoadDataSet(cmd, "Company","Insurances", "FixedAssetsTable")

			End Using

		End Using

	End Function

#End Region

#Region "Supporting Objects"

	''' <summary>
	''' Description has no explicit value, so it takes 2, one more than Code.
	''' </summary>
	Public Enum InsurancesReportSortOrder
		Code = 1

		Description
	End Enum

#End Region

End Class

End Namespace
