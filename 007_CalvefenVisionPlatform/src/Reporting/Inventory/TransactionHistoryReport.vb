Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security

Namespace Reporting.Inventory

#Region " Parent "

    ''' <summary>
    ''' This is the transaction history report. It filters by comma-separated id lists for products,
    ''' groups, locations and sort codes, and by a financial period or date range. The start and end
    ''' dates are locked unless the period is Custom.
    ''' </summary>
    <Serializable()> _
    Public Class TransactionHistoryReportPlatform
        Inherits ReportingBusinessBase(Of TransactionHistoryReportPlatform)
        Implements IDateRange


#Region " Business Properties & Methods "

        ''' <summary>
        ''' Explicit values keep each member's number fixed even if members are reordered.
        ''' </summary>
        Public Enum TransactionHistoryReportSortBy
            Code = 0
            Description = 1
        End Enum

        Public Enum TransactionHistoryReportSecondarySortBy
            [Date] = 0
            Location = 1
        End Enum

        Public Enum TransactionHistoryReportGroupBy
            None = 0
            Group = 1
            SortCode = 2
        End Enum

        ''' <summary>
        ''' Maintains metadata about <see cref="GroupBy"/> property.
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of TransactionHistoryReportGroupBy) = RegisterProperty(Of TransactionHistoryReportGroupBy)(Function(c) c.GroupBy)
        ''' <summary>
        ''' GroupBy is shown as an enumeration picker in the sorting category.
        ''' </summary>
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportGroupBy), 0)> _
        Public Property GroupBy() As TransactionHistoryReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As TransactionHistoryReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="SortBy"/> property.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of TransactionHistoryReportSortBy) = RegisterProperty(Of TransactionHistoryReportSortBy)(Function(c) c.SortBy)
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportSortBy), 1)> _
        Public Property SortBy() As TransactionHistoryReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As TransactionHistoryReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="SecondarySortBy"/> property.
        ''' </summary>
        Private Shared ReadOnly _SecondarySortByProperty As PropertyInfo(Of TransactionHistoryReportSecondarySortBy) = RegisterProperty(Of TransactionHistoryReportSecondarySortBy)(Function(c) c.SecondarySortBy)
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportSecondarySortBy), 2)> _
        Public Property SecondarySortBy() As TransactionHistoryReportSecondarySortBy
            Get
                Return GetProperty(_SecondarySortByProperty)
            End Get
            Set(ByVal value As TransactionHistoryReportSecondarySortBy)
                SetProperty(_SecondarySortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="PeriodChoice"/> property.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Enumerations.FinancialPeriodAndDateChoice) = _
                                                                RegisterProperty(Of Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' Gets or sets the Period Choice.
        ''' </summary>
        Public Property PeriodChoice() As Enumerations.FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal Value As Enumerations.FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The start date is limited by the financial date range rules added in AddBusinessRules.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = _
                                       RegisterProperty(Of Date)(Function(c) c.StartDate)
        ''' <summary>
        ''' Get and Set value of the Start of Date Range
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property StartDate As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The end date must not be before StartDate, under the same date range rules.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = _
                                       RegisterProperty(Of Date)(Function(c) c.EndDate)
        ''' <summary>
        ''' Get and Set value of the End of Date Range
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EndDate As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="Products"/> property.
        ''' </summary>
        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, _
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
        Public Property Products() As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="Groups"/> property.
        ''' </summary>
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, _
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="Locations"/> property.
        ''' </summary>
        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, _
       "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output")> _
        Public Property Locations() As String
            Get
                Return GetProperty(_LocationsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_LocationsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="SortCodes"/> property.
        ''' </summary>
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, _
       "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="IncludeInactive"/> property.
        ''' </summary>
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' When true, inactive records are passed through to the procedure's IncludeInactive
        ''' filter.
        ''' </summary>
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)> _
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="IncludeOnlyWithTransactions"/> property.
        ''' </summary>
        Private Shared ReadOnly _IncludeOnlyWithTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)
        ''' <summary>
        ''' This is true by default from the constructor and is passed straight to the procedure.
        ''' </summary>
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8)> _
        Public Property IncludeOnlyWithTransactions As Boolean
            Get
                Return GetProperty(_IncludeOnlyWithTransactionsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeOnlyWithTransactionsProperty, value)
            End Set
        End Property

        ''' <summary>
        '''if the report reloaded from serialized data or property is start or end date readonly until chnage the period choice property
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' Saved parameters are restored while IsSerialized is set, so every property is
            ' writable then. StartDate and EndDate can then be reloaded in any order relative to
            ' PeriodChoice without being refused.
            If IsSerialized Then Return True

            ' The property names are compared as strings, so the registered names of StartDate and
            ' EndDate must not change.
            If propertyName = _StartDateProperty.Name OrElse
               propertyName = _EndDateProperty.Name Then

                ' Start and end dates are editable only for a Custom period. For any other choice
                ' they stay read-only until PeriodChoice is changed to Custom.
                If PeriodChoice <> Enumerations.FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If

            End If

            ' Every other property, and the dates under a Custom period, fall back to the base
            ' write rules.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Validation rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                'start Date should be less than or equal to end date
                'Start date should be greater than start of end date as in current transaction year
                CommonRules.AddFinancialDateRangeRules(Of TransactionHistoryReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With

        End Sub

        ''' <summary>
        ''' The setter method to validate the register period choice upto some property
        ''' </summary>
        ''' <param name="target">The target object to validate</param>
        ''' <param name="e">Argument of he rule handler</param>
        ''' <returns>True if date is valid and False if date is invalid</returns>
        Private Shared Function UpdatePeriodChoice(target As TransactionHistoryReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            ' BypassPropertyChecks keeps CanWriteProperty from refusing any property the rule
            ' sets, including StartDate and EndDate while PeriodChoice is not Custom. The Using
            ' block restores the checks even if the rule throws.
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(CType(target, IDateRange), e)
            End Using
        End Function
#End Region


#Region " Factory Methods "

        ''' <summary>
        ''' "Transaction History" is the report name given to GetObject, together with the chosen
        ''' default template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As TransactionHistoryReportPlatform
            Return GetObject("Transaction History", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[InventoryTransactionHistory]")
                    ' Each filter string is sent as a table parameter. Parameters are matched by
                    ' name, so the order of these calls does not matter.
                    cmd.Parameters.AddTableParameter("@ProductId", Products)
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@LocationId", Locations)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    ' When PeriodChoice is not Custom, these dates are whatever the period rule
                    ' last set, because the user cannot edit them.
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    cmd.Parameters.AddWithValue("@IncludeOnlyWithTransactions", IncludeOnlyWithTransactions)
                    ' SortBy, SecondarySortBy and GroupBy are not sent to the procedure. Sorting
                    ' and grouping are left to whatever reads those properties.
                    Return LoadDataSet(cmd, "Company", "Product", "TransactionHistory")
                End Using
            End Using

        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Creates a new report with the default parameter values.
        ''' </summary>
        Public Sub New()
            ' All four id filters start as "-2". The same string is what AddTableParameter sends
            ' to the procedure if the user changes nothing.
            Me.LoadProperty(_ProductsProperty, "-2")
            Me.LoadProperty(_SortCodesProperty, "-2")
            Me.LoadProperty(_LocationsProperty, "-2")
            Me.LoadProperty(_GroupsProperty, "-2")
            Me.LoadProperty(_SortByProperty, TransactionHistoryReportSortBy.Code)
            Me.LoadProperty(_SecondarySortByProperty, TransactionHistoryReportSecondarySortBy.Date)
            Me.LoadProperty(_GroupByProperty, TransactionHistoryReportGroupBy.None)
            Me.LoadProperty(_PeriodChoiceProperty, Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)
            Me.LoadProperty(_IncludeInactiveProperty, False)
            ' By default the report leaves out inactive items and lists only items that have
            ' transactions.
            Me.LoadProperty(_IncludeOnlyWithTransactionsProperty, True)

            ' LoadProperty runs no rules, so the rules run once here to check the defaults,
            ' including the date range for CurrentPeriod. Without this, a new report would show no
            ' broken rules until a property was set.
            ValidationRules.CheckRules()
        End Sub

#End Region

    End Class

#End Region

#Region " Location Lookup Info "

    ''' <summary>
    ''' This is a read-only location row for checked-list pickers. It is created only from a data
    ''' reader through GetObject.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class LocationLookupInfo
        Inherits CalvefenReadOnlyBase(Of LocationLookupInfo)
        Implements IComboCheckedList

#Region " Business Properties And Methods "

        ''' <summary>
        ''' Store Location Id
        ''' </summary>
        Private _Id As Integer

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' The fields are set only in Child_Fetch and never change afterwards.
        ''' </summary>
        Private _code As String
        ''' <summary>
        ''' Get the Location Code
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Private _description As String
        ''' <summary>
        ''' Get the Location Description
        ''' </summary>
        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property

        Private _active As Boolean
        ''' <summary>
        ''' Get the value whether the location is active or not
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

        ''' <summary>
        ''' Prevent structure from being created as a new object.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Child Factory Methods "

        ''' <summary>
        ''' Creates an instance using a data reader.
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks>
        ''' Called from the parent and other child classes
        ''' </remarks>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As LocationLookupInfo

            ' FetchChild calls Child_Fetch with the reader already on the current row. The reader
            ' must not be advanced inside the child.
            Return DataPortal.FetchChild(Of LocationLookupInfo)(edr)

        End Function

        ''' <summary>
        ''' Handles Fetching of data using an existing data reader
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks>
        ''' Called from GetObject and DataPortal_Fetch
        ''' </remarks>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                ' Get the field values that you want

                _Id = .GetInteger("LocationId")
                ' These column names must match the SELECT in LocationLookupInfoList. A renamed
                ' column fails here, not in the query.
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")

            End With

        End Sub

#End Region

    End Class

#End Region

#Region " Location Lookup Info List "

    ''' <summary>
    ''' This is the list of non-virtual locations for pickers. It can be loaded in full or only with
    ''' rows changed since a given date.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class LocationLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of LocationLookupInfoList, LocationLookupInfo)

#Region " Business Properties And Methods "

        ''' <summary>
        ''' Prevent object from being created as a new object.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Child Factory Methods "

#End Region

#Region " Data Access Methods "

        ''' <summary>
        ''' Connects to the data source and creates an instance of this object.
        ''' </summary>
        ''' <remarks></remarks>
        ''' <exception cref="Exception">Thrown when any data access error occurs.</exception>
        Private Sub DataPortal_Fetch()

            ' A Nothing criterion means no LastModifiedOn filter, so every non-virtual location is
            ' loaded.
            Call DataPortal_Fetch(New SingleCriteria(Of LocationLookupInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Fetches the data contained in this object from the system.
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LocationLookupInfoList, Date?))

            ' The list must be writable for the Add calls below to succeed.
            Me.IsReadOnly = False

            ' Get a datasource using the connection manager for the connection string.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Create a command object with a connection
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' The base query already has a WHERE clause, so the optional date filter below
                    ' is appended with AND. Only locations whose IsVirtual column is false are
                    ' returned.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} WHERE {5} = @FalseValue", _
                                            "LocationId", "Code", "Description", "IsActive", "[ic].[Location]", "IsVirtual")
                    cmd.Parameters.AddWithValue("@FalseValue", False)

                    If criteria.Value.HasValue Then
                        ' With a date given, only rows modified on or after it are fetched. This
                        ' suits loading changes since a previous retrieval.
                        cmd.CommandText &= String.Format(" AND {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    ' Open a data reader using the command object
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        Do While edr.Read()

                            ' Load each item using the CHILD load factory method
                            MyBase.Add(LocationLookupInfo.GetObject(edr))

                        Loop

                    End Using

                End Using

            End Using
            Me.IsReadOnly = True

        End Sub

#End Region

    End Class

#End Region

#Region " Product Lookup Info "

    ''' <summary>
    ''' This is a read-only product row for checked-list pickers. It is created only from a data
    ''' reader through GetObject.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ProductLookupInfo
        Inherits CalvefenReadOnlyBase(Of ProductLookupInfo)
        Implements IComboCheckedList

#Region " Business Properties And Methods "

        ''' <summary>
        ''' Store Product Id
        ''' </summary>
        Private _Id As Integer

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        ''' <summary>
        ''' Get the Product Code
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Private _description As String
        ''' <summary>
        ''' Get the Product Description
        ''' </summary>
        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property

        Private _active As Boolean
        ''' <summary>
        ''' Get the value whether the product is active or not
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property


        ''' <summary>
        ''' Prevent object from being created as a new object.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Child Factory Methods "

        ''' <summary>
        ''' Creates an instance using a data reader.
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks>
        ''' Called from the parent and other child classes
        ''' </remarks>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ProductLookupInfo

            ' FetchChild calls Child_Fetch with the reader already on the current row.
            Return DataPortal.FetchChild(Of ProductLookupInfo)(edr)

        End Function

        ''' <summary>
        ''' Handles Fetching of data using an existing data reader
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks>
        ''' Called from GetObject and DataPortal_Fetch
        ''' </remarks>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                ' Get the field values that you want

                _Id = .GetInteger("ProductId")
                ' These column names must match the SELECT in ProductLookupInfoList.
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")

            End With

        End Sub

#End Region

    End Class

#End Region

#Region " Product Lookup Info List "

    ''' <summary>
    ''' This is the product list for pickers. It exposes a cache repository registered under
    ''' "Product".
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ProductLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductLookupInfoList, ProductLookupInfo)
        ''' <summary>
        ''' Gets the cache properties object
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
            Get
                Return _cacheProperties
            End Get
        End Property
        ''' <summary>
        ''' Each list instance creates its own repository. CacheProperities returns this field.
        ''' </summary>
        Dim _cacheProperties As New Core.Cache.CacheRepository("Product", Nothing)

#Region " Business Properties And Methods "

        ''' <summary>
        ''' Prevent object from being created as a new object.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Child Factory Methods "

#End Region

#Region " Data Access Methods "

        ''' <summary>
        ''' Connects to the data source and creates an instance of this object.
        ''' </summary>
        ''' <remarks></remarks>
        ''' <exception cref="Exception">Thrown when any data access error occurs.</exception>
        Private Sub DataPortal_Fetch()

            ' A Nothing criterion means every product is loaded, with no LastModifiedOn filter.
            Call DataPortal_Fetch(New SingleCriteria(Of ProductLookupInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Fetches the data contained in this object from the system.
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductLookupInfoList, Date?))

            'Turn off list change events updating 
            Me.IsReadOnly = False
            ' The list is opened for Add, and list-changed events are paused so bound controls are
            ' not notified once per row. Both are restored after the load.
            Me.RaiseListChangedEvents = False

            ' Get a datasource using the connection manager for the connection string.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Create a command object with a connection
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' This query has no WHERE clause, so the date filter below starts with WHERE.
                    ' If a condition is ever added here, that filter must switch to AND.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} ", _
                                            "ProductId", "Code", "Description", "IsActive", "[ic].[Product]")

                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    ' Open a data reader using the command object
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())

                        Do While edr.Read()

                            ' Load each item using the CHILD load factory method
                            MyBase.Add(ProductLookupInfo.GetObject(edr))
                        Loop

                    End Using

                End Using

            End Using
            ' The list goes back to read-only and resumes change events only after every row has
            ' been added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

#Region " Product Group List "

    ''' <summary>
    ''' This report lists product groups. The group ids come through SourceList, not from an
    ''' editable parameter.
    ''' </summary>
    <Serializable()> _
   Public Class ProductGroupListReportPlatform
        Inherits ReportingBusinessBase(Of ProductGroupListReportPlatform)
        ''' <summary>
        ''' The name string must stay equal to the property name, because change notices and write
        ''' checks go by name.
        ''' </summary>
        Private Shared ReadOnly _ProductGroupIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(ProductGroupListReportPlatform), New PropertyInfo(Of String)("ProductGroupId"))

        Public Property ProductGroupId() As String
            Get
                Return GetProperty(_ProductGroupIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductGroupIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="IncludeInactive"/> property.
        ''' </summary>
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)> _
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Setting SourceList is the only way shown here to set ProductGroupId, since that property
        ''' carries no ReportParameterAttribute.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                ProductGroupId = value
            End Set
        End Property

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ProductGroupListReportPlatform
            Return GetObject("Product Groups", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ProductGroupList]")
                    cmd.Parameters.AddTableParameter("@ProductGroupId", ProductGroupId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    ' The procedure receives the group id list and the inactive flag.
                    Return LoadDataSet(cmd, "Company", "ProductGroup", "AccountsTable")
                End Using
            End Using
        End Function

        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)

            Dim parameters = MyBase.GetParameters

            ' PrintAccounts is true only when the inventory posting methods include posting by
            ' product group.
            parameters.Add("PrintAccounts", Platform.Common.DefaultManager.GetManager.IC.PostByMethod.Contains(Enumerations.InventoryPostByMethod.ProductGroup))

            Return parameters
        End Function

    End Class
#End Region

#Region " Location List "
    ''' <summary>
    ''' This report lists locations. The location ids come through SourceList, not from an editable
    ''' parameter.
    ''' </summary>
    <Serializable()> _
Public Class LocationListReportPlatform
        Inherits ReportingBusinessBase(Of LocationListReportPlatform)
        ''' <summary>
        ''' The name string must stay equal to the property name, because change notices and write
        ''' checks go by name.
        ''' </summary>
        Private Shared ReadOnly _LocationIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(LocationListReportPlatform), New PropertyInfo(Of String)("LocationId"))

        Public Property LocationId() As String
            Get
                Return GetProperty(_LocationIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_LocationIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maintains metadata about <see cref="IncludeInactive"/> property.
        ''' </summary>
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <Calvefen.Vision.Platform.Reporting.ReportParameterAttribute("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)> _
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Setting SourceList is the only way shown here to set LocationId, since that property
        ''' carries no ReportParameterAttribute.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                LocationId = value
            End Set
        End Property

        Public Shared Function GetReport(ByVal defaultTemplate As String) As LocationListReportPlatform
            Return GetObject("Locations", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[LocationList]")
                    cmd.Parameters.AddTableParameter("@LocationId", LocationId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    Return LoadDataSet(cmd, "Company", "Location", "AccountsTable")
                End Using
            End Using
        End Function

        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)

            Dim parameters = MyBase.GetParameters

            ' PrintAccounts is true only when the inventory posting methods include posting by
            ' location.
            parameters.Add("PrintAccounts", Platform.Common.DefaultManager.GetManager.IC.PostByMethod.Contains(Enumerations.InventoryPostByMethod.Location))

            Return parameters
        End Function

    End Class
#End Region

End Namespace
