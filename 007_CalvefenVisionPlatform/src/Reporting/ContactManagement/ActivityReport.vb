' Four report objects collect filter values and fetch report data from stored procedures in the
' rpt schema. Each class is a serializable ReportingBusinessBase type. Each has a shared GetReport
' that calls GetObject with a fixed report name, and a SourceList setter that puts an incoming ID
' list into the class's main ID property. Each also has a GetReportData that opens a Platform
' company connection, binds the filter properties as command parameters and loads named tables
' into a DataSet. The activity report adds date-range, lookup and sort filters. Its dates are
' writable only when the period choice is Custom, and a date-range rule set registered in
' AddBusinessRules uses UpdatePeriodChoice as its callback.
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Contacts
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Csla

Namespace Reporting.ContactManagement

#Region "Template List"
    ''' <summary>
    ''' Template list report. TemplateListId is the only value it sends to [rpt].[TemplateList], and
    ''' it can be filled either directly or through SourceList.
    ''' </summary>
    <Serializable()> _
Public Class TemplateListReportPlatform
        Inherits ReportingBusinessBase(Of TemplateListReportPlatform)

#Region " Properties "

        ''' <summary>
        ''' Maintains metadata about <see cref="TemplateListId"/> property.
        ''' </summary>
        Private Shared ReadOnly _TemplateListIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TemplateListId)
        ''' <summary>
        ''' Gets or sets the Template List Id value.
        ''' </summary>
        Public Property TemplateListId() As String
            Get
                ' Reads through the registered PropertyInfo rather than a backing field, so the
                ' value lives in the CSLA field manager that LoadProperty and SetProperty also
                ' use.
                Return GetProperty(_TemplateListIdProperty)
            End Get
            Set(ByVal value As String)
                ' SetProperty consults CanWriteProperty below before storing, so the IsSerialized
                ' shortcut there also applies to this setter.
                SetProperty(_TemplateListIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Used for Source List.
        ''' </summary>
        ''' <value>Accepts a string of ID's delimiter by commas.</value>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                ' SourceList is write-only and forwards the value unchanged to TemplateListId. The
                ' ID list a caller hands over becomes the report filter; it is not split or
                ' checked here.
                TemplateListId = value
            End Set
        End Property

#End Region

#Region " Permissions "

        ''' <summary>
        ''' Field-level write permission. While IsSerialized is true, True is returned before the
        ''' base check runs, so every property is writable in that state. Otherwise the base class
        ''' decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If IsSerialized Then
                Return True
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

        ''' <summary>
        ''' Factory entry point. It passes the fixed report name "Templates" and the caller's
        ''' default template name to the base GetObject and returns the instance it produces.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As TemplateListReportPlatform

            Return GetObject("Templates", defaultTemplate)

        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet

            ' The nested Using blocks dispose the command first and the company manager second, so
            ' the manager's connection stays open for every use of the command.
            Using managerCompany = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The ID string is bound through AddTableParameter. LoadDataSet then receives the
                ' command followed by the table names Company and TemplateList, in that order.
                Using cmdData = ConnectionManager.CreateReportCommand(managerCompany.Connection, "[rpt].[TemplateList]")

                    'Add parameters
                    cmdData.Parameters.AddTableParameter("@TemplateListId", _
                            Me.TemplateListId.ToString())

                    'Get Data
                    GetReportData = LoadDataSet(cmdData, "Company", _
                                                "TemplateList")
                End Using
            End Using

        End Function

    End Class
#End Region

#Region "Case File Category"

    ''' <summary>
    ''' Same shape as the template list report, plus an IncludeInactive flag. Both values are sent
    ''' to [rpt].[CaseFileCategory].
    ''' </summary>
    <Serializable()> _
Public Class CaseFileCategoryReportPlatform
        Inherits ReportingBusinessBase(Of CaseFileCategoryReportPlatform)

#Region " Properties "

        ''' <summary>
        ''' Maintains metadata about <see cref="CaseFileCategoryId"/> property.
        ''' </summary>
        Private Shared ReadOnly _CaseFileCategoryIdProperty As _
            PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CaseFileCategoryId)
        ''' <summary>
        ''' Gets or sets the Case File Category Id value.
        ''' </summary>
        Public Property CaseFileCategoryId() As String
            Get
                Return GetProperty(_CaseFileCategoryIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CaseFileCategoryIdProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' IncludeInactive is a Boolean, so it reads False until set. Its ReportParameter attribute
        ''' names a DevExpress CheckEdit under Filtering at position 0 with an empty query argument.
        ''' </summary>
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Used for Source List.
        ''' </summary>
        ''' <value>Accepts a string of ID's delimiter by commas.</value>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                ' Forwarding an ID list here replaces any CaseFileCategoryId set earlier and
                ' leaves IncludeInactive as it was.
                CaseFileCategoryId = value
            End Set
        End Property

#End Region

#Region " Permissions "

        ''' <summary>
        ''' Same rule as the other reports: unconditional write access while IsSerialized is true,
        ''' base permissions otherwise.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If IsSerialized Then
                Return True
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

        Public Shared Function GetReport(ByVal defaultTemplate As String) As CaseFileCategoryReportPlatform

            ' Requests the report under the name "Case File Categories" with the caller's
            ' template.
            Return GetObject("Case File Categories", defaultTemplate)

        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet

            Using managerCompany = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Result tables are loaded under the names Company and CaseFileCategory, in that
                ' order.
                Using cmdData = ConnectionManager.CreateReportCommand(managerCompany.Connection, "[rpt].[CaseFileCategory]")

                    'Add parameters
                    cmdData.Parameters.AddTableParameter("@CaseFileCategoryId", _
                            Me.CaseFileCategoryId.ToString())
                    ' Unlike the category IDs, the flag is bound with AddWithValue as a single
                    ' scalar value rather than through AddTableParameter.
                    cmdData.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)

                    'Get Data
                    GetReportData = LoadDataSet(cmdData, "Company", _
                                                "CaseFileCategory")
                End Using
            End Using

        End Function

    End Class

#End Region

#Region "Activity Category"

    ''' <summary>
    ''' Activity category report with one ID-list filter, ActivityCategoryId, sent to
    ''' [rpt].[ActivityCategory]. No other parameters are bound.
    ''' </summary>
    <Serializable()> _
Public Class ActivityCategoryReportPlatform
        Inherits ReportingBusinessBase(Of ActivityCategoryReportPlatform)

#Region " Properties "

        ''' <summary>
        ''' Maintains metadata about <see cref="ActivityCategoryId"/> property.
        ''' </summary>
        Private Shared ReadOnly _ActivityCategoryIdProperty As _
            PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityCategoryId)
        ''' <summary>
        ''' Gets or sets the Activity Category Id value.
        ''' </summary>
        Public Property ActivityCategoryId() As String
            Get
                Return GetProperty(_ActivityCategoryIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ActivityCategoryIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Used for Source List.
        ''' </summary>
        ''' <value>Accepts a string of ID's delimiter by commas.</value>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                ' Writing SourceList overwrites ActivityCategoryId in full.
                ActivityCategoryId = value
            End Set
        End Property

#End Region

#Region " Permissions "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If IsSerialized Then
                Return True
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ActivityCategoryReportPlatform

            ' The report name passed to GetObject is "Activity Categories".
            Return GetObject("Activity Categories", defaultTemplate)

        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet

            Using managerCompany = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Tables come back named Company and ActivityCategory, in that order.
                Using cmdData = ConnectionManager.CreateReportCommand(managerCompany.Connection, "[rpt].[ActivityCategory]")

                    'Add parameters
                    cmdData.Parameters.AddTableParameter("@ActivityCategoryId", _
                            Me.ActivityCategoryId.ToString())

                    'Get Data
                    GetReportData = LoadDataSet(cmdData, "Company", _
                                                "ActivityCategory")
                End Using
            End Using

        End Function

    End Class

#End Region

#Region "Activity"

    ''' <summary>
    ''' Activity report with the widest filter set. It takes an optional ActivityId list, a required
    ''' start and end date tied to a financial period choice through IDateRange, six ID-list lookups
    ''' and a sort order. All of these plus the current user's logon ID go to
    ''' [rpt].[ContactManagementActivity].
    ''' </summary>
    <Serializable()> _
Public Class ActivityReportPlatform
        Inherits ReportingBusinessBase(Of ActivityReportPlatform)
        Implements Platform.Validation.IDateRange

#Region " Enumerations "

        ''' <summary>
        ''' Values for SortBy. The constructor starts the report at None (0), and the SortBy
        ''' attribute passes this enum type to an enumeration lookup control.
        ''' </summary>
        Public Enum ActivityReportSortOrder As Integer
            None = 0
            ActivityNumber = 1
        End Enum

#End Region

#Region " Properties "

#Region " Activity ID "

        ''' <summary>
        ''' Maintains metadata about <see cref="ActivityId"/> property.
        ''' </summary>
        Private Shared ReadOnly _ActivityIdProperty As _
            PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityId)
        ''' <summary>
        ''' Gets or sets the Activity Id value.
        ''' </summary>
        Public Property ActivityId() As String
            Get
                Return GetProperty(_ActivityIdProperty)
            End Get
            Set(ByVal value As String)
                ' GetParameters tests whether ActivityId is null or empty to decide whether the
                ' normal filter parameters apply.
                SetProperty(_ActivityIdProperty, value)
            End Set
        End Property

#End Region

#Region " Sort By "

        ''' <summary>
        ''' Sort order is stored as the enum itself. Its attribute places it under Sorting at
        ''' position 0, apart from the Filtering positions 1 to 8 used by this class's date and
        ''' lookup filters.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As _
                PropertyInfo(Of ActivityReportPlatform.ActivityReportSortOrder) = RegisterProperty(Of ActivityReportPlatform.ActivityReportSortOrder)(Function(c) c.SortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ActivityReportPlatform.ActivityReportSortOrder), 0, "")> _
        Public Property SortBy() As ActivityReportPlatform.ActivityReportSortOrder
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As ActivityReportPlatform.ActivityReportSortOrder)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

#End Region

#Region " Period Choice "

        ''' <summary>
        ''' Maintains metadata about <see cref="PeriodChoice"/> property.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' Gets or sets the Period Choice value.
        ''' </summary>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements Platform.Validation.IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                ' Setting PeriodChoice changes what CanWriteProperty allows for StartDate and
                ' EndDate: only Custom leaves them open to ordinary writes.
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

#End Region

#Region " Date Started From "

        ''' <summary>
        ''' StartDate is marked Required and implements IDateRange.StartDate, so UpdatePeriodChoice
        ''' reaches it through the interface.
        ''' </summary>
        Private Shared ReadOnly _StartedDateFromProperty As _
            PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        <Platform.Validation.Required()> _
        <Reporting.ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1, "")> _
        Public Property StartDate() As Date Implements Platform.Validation.IDateRange.StartDate
            Get
                Return GetProperty(_StartedDateFromProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartedDateFromProperty, value)
            End Set
        End Property

#End Region

#Region " Date Started To "

        ''' <summary>
        ''' EndDate is the second half of the range passed to AddFinancialDateRangeRules. The
        ''' constructor starts it at the system date, with StartDate one month earlier.
        ''' </summary>
        Private Shared ReadOnly _StartedDateToProperty As _
            PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        <Platform.Validation.Required()> _
        <Reporting.ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 2, "")> _
        Public Property EndDate() As Date Implements Platform.Validation.IDateRange.EndDate
            Get
                Return GetProperty(_StartedDateToProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartedDateToProperty, value)
            End Set
        End Property

#End Region

#Region " Suppliers "

        ''' <summary>
        ''' Each lookup filter is a string of comma-separated IDs. The attribute's last argument is
        ''' a query whose {0} takes those IDs and joins the matching supplier Code values with
        ''' commas via COALESCE. For example, two selected suppliers with codes A and B yield "A,B".
        ''' </summary>
        Private Shared ReadOnly _SuppliersProperty As _
            PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")> _
        Public Property Suppliers() As String
            Get
                Return GetProperty(_SuppliersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SuppliersProperty, value)
            End Set
        End Property

#End Region

#Region " Customers "

        ''' <summary>
        ''' Same pattern as Suppliers, using customer codes at position 4.
        ''' </summary>
        Private Shared ReadOnly _CustomersProperty As _
            PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

#End Region

#Region " Activity Category "

        ''' <summary>
        ''' Same pattern, using activity category codes at position 5.
        ''' </summary>
        Private Shared ReadOnly _ActivityCategoryProperty As _
            PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityCategory)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ActivityCategoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[ActivityCategory] WHERE [ActivityCategoryId] IN ({0});SELECT @Output")> _
        Public Property ActivityCategory() As String
            Get
                Return GetProperty(_ActivityCategoryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ActivityCategoryProperty, value)
            End Set
        End Property

#End Region

#Region " Activity Status ID "

        ''' <summary>
        ''' The property is named ActivityStatus, but its query matches StatusId values and returns
        ''' status codes, at position 6.
        ''' </summary>
        Private Shared ReadOnly _ActivityStatusProperty As _
            PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityStatus)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ActivityStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")> _
        Public Property ActivityStatus() As String
            Get
                Return GetProperty(_ActivityStatusProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ActivityStatusProperty, value)
            End Set
        End Property

#End Region

#Region " Activity Type ID "

        Private Shared ReadOnly _ActivityTypeProperty As _
            PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityType)
        ''' <summary>
        ''' Unlike the other lookups, this one passes the Core.Enumerations.ActivityType enum to an
        ''' enumeration checked combo. Its query returns the ActivityType text column rather than a
        ''' Code.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", ParameterControlCategory.Filtering, GetType(Core.Enumerations.ActivityType), 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ActivityType] FROM [core].[ActivityType] WHERE [ActivityTypeId] IN ({0});SELECT @Output")> _
        Public Property ActivityType() As String
            Get
                Return GetProperty(_ActivityTypeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ActivityTypeProperty, value)
            End Set
        End Property

#End Region

#Region " Assigned To "

        Private Shared ReadOnly _UserIdProperty As _
            PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserId)
        ''' <summary>
        ''' The assigned-user filter keeps the name UserId. Its query returns UserName values joined
        ''' by commas.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.UserCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [UserName] FROM [admin].[User] WHERE [UserId] IN ({0});SELECT @Output")> _
        Public Property UserId() As String
            Get
                Return GetProperty(_UserIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_UserIdProperty, value)
            End Set
        End Property


#End Region

        ''' <summary>
        ''' Used for Source List.
        ''' </summary>
        ''' <value>Accepts a string of ID's delimiter by commas.</value>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                ' SourceList fills ActivityId, and a non-empty ActivityId makes GetParameters
                ' return an empty dictionary. So a report opened from a list of activities carries
                ' no filter parameters.
                ActivityId = value
            End Set
        End Property

#End Region

#Region " Permissions "

        ''' <summary>
        ''' Grant field-level property change permissions.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' While IsSerialized is true, every property, including both dates, is writable
            ' regardless of PeriodChoice.
            If IsSerialized Then
                Return True
            End If

            Select Case propertyName

                ' For the two date fields, any PeriodChoice other than Custom denies the write.
                ' With Custom, or for any other property, the base check decides. For example,
                ' under CurrentPeriod a StartDate edit is refused, but after switching to Custom
                ' the same edit reaches the base check.
                Case _StartedDateFromProperty.Name, _
                     _StartedDateToProperty.Name
                    'Only manually enter if setting to custom...

                    If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                        Return False
                    End If

            End Select

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Validation "

        ''' <summary>
        ''' Validation Rules
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first, then the shared financial date-range rules for the
            ' start, end and period-choice properties, with UpdatePeriodChoice supplied as the
            ' callback delegate.
            MyBase.AddBusinessRules()
            Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of ActivityReportPlatform)(Me.ValidationRules, _
                                                                                         _StartedDateFromProperty, _
                                                                                         _StartedDateToProperty, _
                                                                                         _PeriodChoiceProperty, _
                                                                                         AddressOf UpdatePeriodChoice)

        End Sub

        Private Shared Function UpdatePeriodChoice(ByVal target As ActivityReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' BypassPropertyChecks suspends CSLA's authorization and rule checks on setters inside
            ' the block. Writes made through IDateRange are then not refused by CanWriteProperty,
            ' which otherwise blocks date edits unless PeriodChoice is Custom.
            Using target.BypassPropertyChecks
                ' The Boolean from FinancialPeriodAndDateChoiceChange becomes the rule result. The
                ' DirectCast succeeds because this class implements IDateRange.
                Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(DirectCast(target, Platform.Validation.IDateRange), e)
            End Using
        End Function

#End Region

        ''' <summary>
        ''' Defaults are seeded with LoadProperty, which stores values without the permission checks
        ''' and rules that SetProperty runs. This matters because the dates are loaded while
        ''' PeriodChoice is not Custom, and SetProperty would refuse them.
        ''' </summary>
        Public Sub New()
            ' Each of the six lookup filters starts as the string "-2", and that value is what
            ' GetReportData binds if the user never changes it.
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_SuppliersProperty, "-2")
            LoadProperty(_ActivityCategoryProperty, "-2")
            LoadProperty(_ActivityStatusProperty, "-2")
            LoadProperty(_ActivityTypeProperty, "-2")
            LoadProperty(_UserIdProperty, "-2")
            LoadProperty(_SuppliersProperty, "-2")
            ' The range defaults to one month back from the system date read through
            ' UserDefaultManager. A system date of 15 March gives StartDate 15 February and
            ' EndDate 15 March. AddMonths clamps to the month's last day, so 31 March gives 28 or
            ' 29 February.
            LoadProperty(_StartedDateFromProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
            LoadProperty(_StartedDateToProperty, UserDefaultManager.GetManager().CM.SystemDate)
            ' PeriodChoice starts at CurrentPeriod, so the dates just loaded cannot be changed by
            ' ordinary writes until it becomes Custom.
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_SortByProperty, ActivityReportSortOrder.None)
            ' Rules attached to PeriodChoice run first. CheckRules() then runs every rule, so a
            ' new object's broken-rule state covers all seeded values.
            Me.ValidationRules.CheckRules(_PeriodChoiceProperty)
            Me.ValidationRules.CheckRules()
        End Sub

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ActivityReportPlatform
            ' The report name passed to GetObject is "Activities".
            Return GetObject("Activities", defaultTemplate)
        End Function

        ''' <summary>
        ''' With ActivityId as "" or Nothing, this returns the base class's parameter dictionary.
        ''' With a non-empty ActivityId such as "12,15", it returns a new empty dictionary.
        ''' </summary>
        Public Overrides Function GetParameters() As Dictionary(Of String, Object)

            ' IfActivity ID is provided , then there is no need to have parameters.
            If String.IsNullOrEmpty(Me.ActivityId) Then
                Return MyBase.GetParameters()
            End If

            Return New Dictionary(Of String, Object)

        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet

            ' Five tables are loaded under the names Company, Activity, ActivityContact,
            ' CustomerTable and SupplierTable, in that order.
            Using managerCompany = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmdData = ConnectionManager.CreateReportCommand(managerCompany.Connection, _
                                                                    "[rpt].[ContactManagementActivity]")

                    'Add Activity ID if provided..
                    cmdData.Parameters.AddTableParameter("@ActivityId", Me.ActivityId)

                    ' Dates are bound even when ActivityId is set, so the procedure receives the
                    ' same full parameter list in every case.
                    cmdData.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    cmdData.Parameters.AddWithValue("@EndDate", Me.EndDate)

                    ' The six lookup strings go in as table parameters, including any still at the
                    ' seeded "-2".
                    cmdData.Parameters.AddTableParameter("@CustomerId", Me.Customers)
                    cmdData.Parameters.AddTableParameter("@SupplierId", Me.Suppliers)
                    cmdData.Parameters.AddTableParameter("@ActivityCategoryId", Me.ActivityCategory)
                    cmdData.Parameters.AddTableParameter("@ActivityStatusId", Me.ActivityStatus)
                    cmdData.Parameters.AddTableParameter("@ActivityTypeId", Me.ActivityType)
                    cmdData.Parameters.AddTableParameter("@UserId", Me.UserId)
                    ' The current principal's UserId is read when the data is fetched, not when
                    ' the object was built, and is sent as @LogonId.
                    cmdData.Parameters.AddWithValue("@LogonId", Security.Principal.CurrentPrincipal().UserId)

                    'Get Data
                    GetReportData = LoadDataSet(cmdData, "Company", _
                                                "Activity", _
                                                "ActivityContact", _
                                                "CustomerTable", _
                                                "SupplierTable")
                End Using
            End Using

        End Function

    End Class

#End Region

End Namespace
