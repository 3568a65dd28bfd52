' Defines the Case Files report's parameter object and two lookup item types, plus a list that
' loads case file categories. CaseFileReportPlatform registers each filter as a CSLA property, and
' its ReportParameter attributes give an editor control, a category, a display order and, for
' multi-select filters, a SQL template. The constructor seeds every filter and the date range,
' then runs the rules, so a new instance starts in a ruled state. GetReportData sends the filters
' to one stored procedure and returns its result sets. CaseFileCategoryLookupInfoList fills itself
' row by row through CaseFileCategoryLookupInfo.GetObject, and each row is read in Child_Fetch.
Imports System
Imports System.Linq.Expressions
Imports System.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports System.Linq
Imports System.Collections.Generic
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Extensions
Imports System.Reflection


Namespace Reporting.ContactManagement
	''' <summary>
	''' Report parameter object for the Case Files report, bound to a date range through IDateRange
	''' so the shared financial date rules can drive StartDate and EndDate from PeriodChoice.
	''' </summary>
	<Serializable()> _
	Public Class CaseFileReportPlatform
		Inherits ReportingBusinessBase(Of CaseFileReportPlatform)
		Implements IDateRange

#Region " Properties "

#Region " Properties "

		''' <summary>
		''' Maintains metadata about <see cref="CaseFileId"/> property.
		''' </summary>
		Private Shared ReadOnly _CaseFileIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CaseFileId)


		Public Property CaseFileId() As String
			Get
				Return GetProperty(_CaseFileIdProperty)
			End Get
			Set(ByVal value As String)
				SetProperty(_CaseFileIdProperty, value)
			End Set
		End Property


		''' <summary>
		''' Maintains metadata about <see cref="SortBy"/> property.
		''' </summary>
		Private Shared ReadOnly _SortByProperty As PropertyInfo(Of CaseFileReportSortOrder) = RegisterProperty(Of CaseFileReportSortOrder)(Function(c) c.SortBy)

		''' <summary>
		''' Sort parameter shown in the Sorting category at order 0. The enum type is passed so the
		''' lookup editor can list CaseFileReportSortOrder values.
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(CaseFileReportSortOrder), 0)>
		Public Property SortBy() As CaseFileReportSortOrder
			Get
				Return GetProperty(_SortByProperty)
			End Get
			Set(ByVal value As CaseFileReportSortOrder)
				SetProperty(_SortByProperty, value)
			End Set
		End Property

		''' <summary>
		''' The period for the From &amp; To dates.
		''' </summary>
		Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Core.Enumerations.FinancialPeriodAndDateChoice) = _
			  RegisterProperty(Of Core.Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

		''' <summary>
		''' Implements IDateRange.PeriodChoice, which the rule helper reads. Any value other than
		''' Custom makes CanWriteProperty lock StartDate and EndDate.
		''' </summary>
		Public Property PeriodChoice() As Core.Enumerations.FinancialPeriodAndDateChoice Implements Platform.Validation.IDateRange.PeriodChoice
			Get
				Return GetProperty(_PeriodChoiceProperty)
			End Get
			Set(ByVal value As Core.Enumerations.FinancialPeriodAndDateChoice)
				SetProperty(_PeriodChoiceProperty, value)
			End Set
		End Property

		''' <summary>
		''' Maintains metadata about <see cref="StartDate" /> property.
		''' </summary>
		Private Shared ReadOnly _DateFromProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)

		''' <summary>
		''' The start date for the query.
		''' </summary>        
		''' <value>A <see cref="DateTime" /> value containing the start date.</value>
		<Required()>
		<ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1)>
		Public Property StartDate() As DateTime Implements IDateRange.StartDate
			Get
				Return GetProperty(_DateFromProperty)
			End Get
			Set(ByVal value As DateTime)
				SetProperty(_DateFromProperty, value)
			End Set
		End Property

		''' <summary>
		''' Maintains metadata about <see cref="EndDate" /> property.
		''' </summary>
		Private Shared ReadOnly _DateToProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)

		''' <summary>
		''' The end date for the query.
		''' </summary>
		''' <value>A <see cref="DateTime" /> value containing the end date.</value>
		<Required()>
		<ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 2)>
		Public Property EndDate() As DateTime Implements IDateRange.EndDate
			Get
				Return GetProperty(_DateToProperty)
			End Get
			Set(ByVal value As DateTime)
				SetProperty(_DateToProperty, value)
			End Set
		End Property


		''' <summary>
		''' Maintains metadata about <see cref="Suppliers"/> property.
		''' </summary>
		Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)

		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")>
		Public Property Suppliers() As String
			Get
				Return GetProperty(_SuppliersProperty)
			End Get
			Set(ByVal value As String)
				SetProperty(_SuppliersProperty, value)
			End Set
		End Property


		''' <summary>
		''' Maintains metadata about <see cref="Customers"/> property.
		''' </summary>
		Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)

		''' <summary>
		''' Same joining pattern as Suppliers, but it reads customer codes from [dr].[Customer] for
		''' the chosen CustomerId values.
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
		Public Property Customers() As String
			Get
				Return GetProperty(_CustomersProperty)
			End Get
			Set(ByVal value As String)
				SetProperty(_CustomersProperty, value)
			End Set
		End Property

		''' <summary>
		''' Maintains metadata about <see cref="CaseFileCategory"/> property.
		''' </summary>
		Private Shared ReadOnly _CaseFileCategoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CaseFileCategory)

		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CaseFileCategoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[CasefileCategory] WHERE [CasefileCategoryId] IN ({0});SELECT @Output")>
		Public Property CaseFileCategory() As String
			Get
				Return GetProperty(_CaseFileCategoryProperty)
			End Get
			Set(ByVal value As String)
				SetProperty(_CaseFileCategoryProperty, value)
			End Set
		End Property

		''' <summary>
		''' Maintains metadata about <see cref="CaseFileStatus"/> property.
		''' </summary>
		Private Shared ReadOnly _CaseFileStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CasefileStatus)

		''' <summary>
		''' Joins status codes from [cm].[Status]. The property is registered against
		''' CasefileStatus, which is the name this declaration uses.
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CasefileStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")>
		Public Property CasefileStatus() As String
			Get
				Return GetProperty(_CaseFileStatusProperty)
			End Get
			Set(ByVal value As String)
				SetProperty(_CaseFileStatusProperty, value)
			End Set
		End Property

		''' <summary>
		''' Maintains metadata about <see cref="UserId"/> property.
		''' </summary>
		Private Shared ReadOnly _UserIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserId)

		''' <summary>
		''' Unlike the other filters, this template joins UserName rather than Code, so the display
		''' text lists user names.
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.UserCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [UserName] FROM [admin].[User] WHERE [UserId] IN ({0});SELECT @Output")>
		Public Property UserId() As String
			Get
				Return GetProperty(_UserIdProperty)
			End Get
			Set(ByVal value As String)
				SetProperty(_UserIdProperty, value)
			End Set
		End Property

		''' <summary>
		''' Maintains metadata about <see cref="ProjectId"/> property.
		''' </summary>
		Private Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectId)

		''' <summary>
		''' The query joins "Code (Name)" of every chosen project. It is Required, and the
		''' constructor loads "-2", so it starts non-empty.
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProjectCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] IN ({0}); SELECT @Output")>
		<Required>
		Public Property ProjectId() As String
			Get
				Return GetProperty(_ProjectIdProperty)
			End Get
			Set(ByVal value As String)
				SetProperty(_ProjectIdProperty, value)
			End Set
		End Property

		''' <summary>
		''' The only way a caller supplies specific case files. The value is stored as-is in
		''' CaseFileId, with no parsing here.
		''' </summary>
		Public Overrides WriteOnly Property SourceList As String
			Set(value As String)
				Me.CaseFileId = value
			End Set
		End Property

#End Region

#End Region

#Region " Business & Validation Rules "

		''' <summary>
		''' Gives the write permission for each property, layered over the base class check.
		''' </summary>
		Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
			' While IsSerialized is true, every property is writable, including the dates that are
			' otherwise locked.
			If IsSerialized Then Return True

			' StartDate and EndDate can be written only when PeriodChoice is Custom. For example,
			' with CurrentPeriod, CanWriteProperty for either date returns False and any other
			' property falls through to the base check.
			If (propertyName = _DateFromProperty.Name OrElse propertyName = _DateToProperty.Name) AndAlso Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
				Return False
			End If
			Return MyBase.CanWriteProperty(propertyName)
		End Function

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()

			' Links the two date properties and PeriodChoice in the shared financial range rules.
			' UpdatePeriodChoice is the callback those rules run when the period changes.
			Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of CaseFileReportPlatform)(Me.ValidationRules,
				_DateFromProperty, _DateToProperty, _PeriodChoiceProperty,
				AddressOf UpdatePeriodChoice)
		End Sub

		''' <summary>
			'''  When <see cref="PeriodChoice"/> is modified, _changes the <see cref="DateFrom"/> 
			'''  <see cref="DateTo">date</see> values according to the selected period in the period choice.
		''' </summary>
			''' <param name="target">The Object being updated.</param>
			''' <param name="e">The <see cref="RuleArgs"/></param>
			''' <returns>Returns True if the properties validate sucessfully.</returns>
		Private Shared Function UpdatePeriodChoice(ByVal target As CaseFileReportPlatform, ByVal e As RuleArgs) As Boolean
			' Starts as True, so only the helper's result can report failure.
			Dim isValid As Boolean = True

			' BypassPropertyChecks lets the helper assign the dates even though CanWriteProperty
			' refuses them for every non-Custom period. Without it, a period change could not move
			' the dates.
			Using target.BypassPropertyChecks
				isValid = Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
			End Using

			Return isValid
		End Function

#End Region

#Region " Constructors "

		''' <summary>
		''' Seeds every filter through LoadProperty, which sets values without the write check or
		''' rule runs, then validates once at the end.
		''' </summary>
		Public Sub New()

			' Each multi-select filter starts as the string "-2". That keeps the Required
			' ProjectId non-empty from the start.
			LoadProperty(_CustomersProperty, "-2")
			LoadProperty(_SuppliersProperty, "-2")
			LoadProperty(_CaseFileCategoryProperty, "-2")
			LoadProperty(_CaseFileStatusProperty, "-2")
			LoadProperty(_UserIdProperty, "-2")
			LoadProperty(_SuppliersProperty, "-2")
			LoadProperty(_ProjectIdProperty, "-2")

			' The default range runs from one month before the user's system date up to that date.
			' AddMonths keeps the day of the month where it exists and otherwise clamps to the
			' last day of the earlier month.
			LoadProperty(_DateFromProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
			LoadProperty(_DateToProperty, UserDefaultManager.GetManager.CM.SystemDate)
			' CurrentPeriod is set after the dates, so the period rule checked next can replace
			' the one-month default with that period's range.
			LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
			LoadProperty(_SortByProperty, CaseFileReportSortOrder.None)

			' The period rule runs first so the dates it may assign are in place before the full
			' check validates them, including the Required dates.
			ValidationRules.CheckRules(_PeriodChoiceProperty)
			ValidationRules.CheckRules()

		End Sub

#End Region

#Region " Other Methods "

		''' <summary>
		''' Passes the report name "Case Files" and the caller's template to the base factory.
		''' </summary>
		Public Shared Function GetReport(ByVal defaultTemplate As String) As CaseFileReportPlatform
			Return GetObject("Case Files", defaultTemplate)
		End Function

		''' <summary>
		''' Values offered by the SortBy editor. The constructor defaults SortBy to None.
		''' </summary>
		Public Enum CaseFileReportSortOrder
			None
			CaseFileNumber
		End Enum

		''' <summary>
		''' Gets the report data.
		''' </summary>
		''' <returns>A dataset containing the report data.</returns>
		Public Overrides Function GetReportData() As DataSet
			' Opens a platform connection through the company manager. Both Using blocks dispose
			' the command and the connection even when loading throws.
			Using cm As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

				Using command As System.Data.SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ContactManagementCaseFile]")

					' The string filters go through AddTableParameter, while the dates and the
					' logon id go as plain values. SortBy and PeriodChoice are not sent, and the
					' dates already carry the period.
					command.Parameters.AddTableParameter("@CaseFileId", CaseFileId)
					command.Parameters.AddWithValue("@StartDate", StartDate)
					command.Parameters.AddWithValue("@EndDate", EndDate)
					command.Parameters.AddTableParameter("@CustomerId", Customers)
					command.Parameters.AddTableParameter("@SupplierId", Suppliers)
					command.Parameters.AddTableParameter("@ProjectId", ProjectId)
					command.Parameters.AddTableParameter("@CaseFileCategoryId", CaseFileCategory)
					command.Parameters.AddTableParameter("@CaseFileStatusId", CasefileStatus)
					command.Parameters.AddTableParameter("@UserId", UserId)
					' The current principal's UserId is always sent with the filters.
					command.Parameters.AddWithValue("@LogonId", Principal.CurrentPrincipal().UserId)

					' The four names label the tables of the returned DataSet in result-set order.
					' Renaming or reordering them changes what readers of the DataSet find by
					' name.
					Return LoadDataSet(command, "Company", "CaseFile", "SupplierTable", "CustomerTable")

				End Using
			End Using
		End Function

		''' <summary>
		''' With no CaseFileId, the base parameter dictionary is returned. Once specific case files
		''' are supplied, an empty dictionary is returned instead.
		''' </summary>
		Public Overrides Function GetParameters() As Dictionary(Of String, Object)
			If String.IsNullOrEmpty(Me.CaseFileId) Then
				Return MyBase.GetParameters()
			Else
				Return New Dictionary(Of String, Object)
			End If

		End Function

#End Region

	End Class

	''' <summary>
	''' Read-only activity category row for checked lookup lists. It can only be built inside the
	''' data portal, from a reader positioned on a row.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class ActivityCategoryLookupInfo

		Inherits CalvefenReadOnlyBase(Of ActivityCategoryLookupInfo)
		Implements IComboCheckedList

		Private _Id As Integer
		Private _Description As String
		Private _Code As String
		Private _Active As Boolean

		Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
			Get
				Return _Id
			End Get
		End Property

		''' <summary>
		''' Gets the name of the activity category to load
		''' </summary>
		''' <value>A <see cref="String" /> value containing the property value.</value>
		Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
			Get
				Return _Description
			End Get
		End Property

		Public ReadOnly Property Code As String Implements IComboCheckedList.Code
			Get
				Return _Code
			End Get
		End Property

		Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
			Get
				Return _Active
			End Get
		End Property

		Private Sub New()
			' Prevent Direct Creation.
		End Sub

		''' <summary>
		''' Friend factory called per row by a list fetch. FetchChild routes the reader to
		''' Child_Fetch below.
		''' </summary>
		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ActivityCategoryLookupInfo
			Return DataPortal.FetchChild(Of ActivityCategoryLookupInfo)(dr)
		End Function

		''' <summary>
		''' Copies the current reader row into the fields. The reader must expose the columns named
		''' here.
		''' </summary>
		Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

			With edr
				_Id = .GetInteger("ActivityCategoryId")
				_Code = .GetString("Code")
				_Description = .GetString("Description")
				_Active = .GetBoolean("TaskActive") OrElse .GetBoolean("EmailActive") OrElse .GetBoolean("PhoneCallActive") OrElse .GetBoolean("RemarkActive") 'any of the activites being active makes the category available
			End With

		End Sub

	End Class

	''' <summary>
	''' Read-only case file category row used by CaseFileCategoryLookupInfoList. Unlike activity
	''' categories, its Active flag comes from a single column.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class CaseFileCategoryLookupInfo

		Inherits CalvefenReadOnlyBase(Of CaseFileCategoryLookupInfo)
		Implements IComboCheckedList

		Private _Id As Integer
		Private _Description As String
		Private _Code As String
		Private _Active As Boolean

		Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
			Get
				Return _Id
			End Get
		End Property

		''' <summary>
		''' Gets the name of the Category.
		''' </summary>
		''' <value>A <see cref="String" /> value containing the property value.</value>
		Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
			Get
				Return _Description
			End Get
		End Property

		Public ReadOnly Property Code As String Implements IComboCheckedList.Code
			Get
				Return _Code
			End Get
		End Property

		Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
			Get
				Return _Active
			End Get
		End Property

		Private Sub New()
			' Prevent Direct Creation.
		End Sub

		''' <summary>
		''' Called once per reader row by the list's fetch. The reader is already advanced by the
		''' caller's Read loop.
		''' </summary>
		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CaseFileCategoryLookupInfo
			Return DataPortal.FetchChild(Of CaseFileCategoryLookupInfo)(dr)
		End Function

		Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

			With edr
				_Id = .GetInteger("CaseFileCategoryId")
				_Code = .GetString("Code")
				_Description = .GetString("Description")
				' IsActive maps directly to Active, with no combining of flags.
				_Active = .GetBoolean("IsActive")
			End With

		End Sub

	End Class

	''' <summary>
	''' Read-only list of case file categories, loaded through the data portal.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class CaseFileCategoryLookupInfoList

		Inherits CalvefenReadOnlyListBase(Of CaseFileCategoryLookupInfoList, CaseFileCategoryLookupInfo)

		Private Sub New()
		End Sub

		''' <summary>
		''' The parameterless fetch passes a null date, so no WHERE clause is added and every
		''' category row is loaded.
		''' </summary>
		Private Sub DataPortal_Fetch()

			DataPortal_Fetch(New SingleCriteria(Of CaseFileCategoryLookupInfoList, Nullable(Of DateTime))(Nothing))

		End Sub

		''' <summary>
		''' A date criterion limits the load to rows with LastModifiedOn on or after it; Nothing
		''' loads all rows.
		''' </summary>
		Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CaseFileCategoryLookupInfoList, Nullable(Of DateTime)))

			' Initialize the list.
			IsReadOnly = False

			Using cm As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

				' Retrieve a data reader for the CaseFileCategory table.
				Using command As System.Data.SqlClient.SqlCommand = cm.Connection.CreateCommand
					command.CommandType = CommandType.Text
					' The column and table names are fixed literals formatted into the text. They
					' must match the column names Child_Fetch reads.
					command.CommandText = String.Format("SELECT {0},
																			 {1}, 
																		   {2}, 
																		 {3} 
																	FROM {4}",
																			"CaseFileCategoryId",
																			"Code",
																			"Description",
																			"IsActive", "[crm].[CaseFileCategory]")

					' With a value, the filter is appended as a parameter rather than formatted
					' into the text, so the date needs no quoting.
					If criteria.Value.HasValue Then
						command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
						command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
					End If

					' Each row read becomes one CaseFileCategoryLookupInfo added in reader order.
					' An empty result leaves the list empty.
					Using dr As New ExtendedSafeDataReader(command.ExecuteReader)

						' Read and add them all to the collection.
						Do While dr.Read

							Add(CaseFileCategoryLookupInfo.GetObject(dr))

						Loop

					End Using

				End Using

			End Using
			' Restores the read-only state that was lifted so Add could run.
			IsReadOnly = True

		End Sub

	End Class


End Namespace
