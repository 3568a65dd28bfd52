' Loads account and account-segment lookup rows and holds the editable parameter object for a
' trial balance report. Each lookup list opens a platform connection, reads rows, and turns each
' row into a child item through the CSLA child data portal. It lifts IsReadOnly only while it adds
' those items. TrialBalanceReportPlatform keeps the filter, zoom, period and currency choices as
' registered CSLA properties. Its business rules keep the period, currency details, valuation
' method and exchange rate consistent, and CanWriteProperty locks fields that the current choices
' make irrelevant. GetReportData sends the choices to the [rpt].[TrialBalance] procedure, and
' GetParameters adds a period caption to the base parameters.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger.Segment
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security

Namespace Reporting.GeneralLedger

#Region "Parameters"

    ''' <summary>
    ''' Type alias for that of the Account Lookup used for Trial Balance Reports
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AccountLookupInfo
        Inherits CalvefenReadOnlyBase(Of AccountLookupInfo)
        Implements IComboCheckedList

#Region "Properties"

        Private _Id As Integer

        ''' <summary>
        ''' Overrides the base class Id and also serves as IComboCheckedList.Id, so a checked combo
        ''' keys each entry by the AccountId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Private _accountTypeId As Integer
        ''' <summary>
        ''' This is not part of IComboCheckedList; it carries the account type id alongside each
        ''' lookup row.
        ''' </summary>
        Public ReadOnly Property AccountTypeId As Integer
            Get
                Return _accountTypeId
            End Get
        End Property

        Private _active As Boolean
        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region "Factory Methods"

        Private Sub New()
            'Available only through factory methods
        End Sub
        ''' <summary>
        ''' FetchChild makes CSLA create the item through the private constructor and call
        ''' Child_Fetch with the reader, which must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AccountLookupInfo
            Return DataPortal.FetchChild(Of AccountLookupInfo)(dr)
        End Function

#End Region

#Region "Data Access"
        ''' <summary>
        ''' Copies the current reader row into the fields. The column names must match what the
        ''' lookup procedure or query returns, or the reader call for the missing column fails.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("AccountId")
                _code = .GetString("AccountCode")
                _description = .GetString("Description")
                _accountTypeId = .GetInteger("AccountTypeId")
                _active = .GetBoolean("IsActive")
            End With
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Read-Only List of Account Lookup Info used for Trial Balance Reports
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AccountLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of AccountLookupInfoList, AccountLookupInfo)
#Region "Cache Properties"
        ''' <summary>
        ''' Gives the base list a cache repository named Account with AccountSettings and
        ''' AccountSegment as its related names, exposed through the CacheProperities override
        ''' below.
        ''' </summary>
        Private _CacheProperties As New Cache.CacheRepository("Account", New List(Of String) From {"AccountSettings", "AccountSegment"})
        Friend Overrides ReadOnly Property CacheProperities() As Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property
#End Region
#Region "Constructors & Initialisers"
        Private Sub New()
            'Available only through factory methods
        End Sub
#End Region
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of AccountLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AccountLookupInfoList, Date?))
            ' Read-only lists reject Add, so the flag is lifted for the load and set back once
            ' every row has been added.
            Me.IsReadOnly = False
            Using managerWrapper = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = managerWrapper.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[gl].[getAccountLookupInfo]"
                    If criteria.Value.HasValue Then
                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value.Value)
                    End If
                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        ' Each row becomes one AccountLookupInfo in reader order. An empty result
                        ' leaves the list empty but still read-only afterwards.
                        While dr.Read
                            Me.Add(AccountLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
        End Sub
    End Class

    ''' <summary>
    ''' Type alias for that of the Account Segment Lookup used for Trial Balance Reports
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AccountSegmentLookupInfo
        Inherits CalvefenReadOnlyBase(Of AccountSegmentLookupInfo)
        Implements IComboCheckedList

#Region "Properties"

        Private _Id As Integer

        ''' <summary>
        ''' Overrides the base Id and implements IComboCheckedList.Id, taken from the SegmentId
        ''' column.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property

        Private _active As Boolean
        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region "Factory Methods"

        Private Sub New()
            'Available only through factory methods
        End Sub
        ''' <summary>
        ''' CSLA builds the item through the private constructor and calls Child_Fetch with the
        ''' reader on its current row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AccountSegmentLookupInfo
            Return DataPortal.FetchChild(Of AccountSegmentLookupInfo)(dr)
        End Function

#End Region

#Region "Data Access"
        ''' <summary>
        ''' Copies the row's segment id, code, description and active flag. The column names must
        ''' match the SELECT in AccountSegmentLookupInfoList.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("SegmentId")
                _code = .GetString("SegmentCode")
                _Description = .GetString("SegmentDescription")
                _active = .GetBoolean("IsActive")
            End With
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Read-Only List of Account Segment Lookup Info used for Trial Balance Reports
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AccountSegmentLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of AccountSegmentLookupInfoList, AccountSegmentLookupInfo)

#Region "Constructors & Initialisers"
        Private Sub New()
            'Available only through factory methods
        End Sub
#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' Fetches the segments of a single priority level by wrapping the level in a
        ''' SingleCriteria for the data portal.
        ''' </summary>
        Public Shared Function GetList(ByVal segmentLevel As SegmentPriorityLevel) As AccountSegmentLookupInfoList
            Return DataPortal.Fetch(Of AccountSegmentLookupInfoList)(New SingleCriteria(Of AccountSegmentLookupInfoList, SegmentPriorityLevel)(segmentLevel))
        End Function
#End Region

#Region "Data Access"
        ''' <summary>
        ''' Besides lifting IsReadOnly for the adds, this also suppresses list-changed events during
        ''' the load, so bound controls are not notified once per row.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AccountSegmentLookupInfoList, SegmentPriorityLevel))
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using managerWrapper = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = managerWrapper.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' The format arguments are fixed column and table names, so the text is
                    ' constant. Only the level value travels as a parameter.
                    cm.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}  FROM {4} WHERE {5} = @SegmentLevelId", "SegmentId", "SegmentCode", "SegmentDescription", "IsActive", "[gl].[Segment]", "SegmentLevelId")
                    ' CInt turns the enumeration into its underlying integer, which is compared
                    ' with SegmentLevelId.
                    cm.Parameters.AddWithValue("@SegmentLevelId", CInt(criteria.Value))
                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Me.Add(AccountSegmentLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Both flags are restored after the reader and connection are disposed, so callers
            ' only ever see a finished, read-only list.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
#End Region

    End Class

#End Region

#Region "Business Object"

    ''' <summary>
    ''' Type alias for that of the Trial Balance Report used within GL
    ''' </summary>
    <Serializable()>
    Public Class TrialBalanceReportPlatform
        Inherits ReportingBusinessBase(Of TrialBalanceReportPlatform)
        Implements IFinancialPeriod, ICurrencyReport

#Region "Business Properties & Methods"

#Region "Public Enumerations"
        ''' <summary>
        ''' These values are the choices for SortOrder. The constructor starts the report on
        ''' AccountCode.
        ''' </summary>
        Public Enum TrialBalanceReportSortOrder
            AccountCode
            AccountDescription
            AccountType
        End Enum

#End Region

#Region "Properties - Public Enumerations"

#Region "Extended Properties - Overridden Properties"

        ''' <summary>
        ''' Carries no ReportParameter attribute, so it gets no parameter control here. Its value
        ''' arrives through the SourceList setter.
        ''' </summary>
        Public Property AccountId As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountId)

        ''' <summary>
        ''' {0} receives the selected account type ids, and the query returns their names, joined by
        ''' commas, read into a 255-character variable.
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2,
                         "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [Name] FROM [gl].[AccountType] " &
                         "WHERE [AccountTypeId] IN ({0}); " &
                         "SELECT @Output")>
        Public Property AccountTypes As String
            Get
                Return GetProperty(_AccountTypesProperty)
            End Get
            Set(value As String)
                SetProperty(_AccountTypesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AccountTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypes)

        ''' <summary>
        ''' Segment1 to Segment5 share this pattern: the attribute ties each to its priority level
        ''' and fills {0} with the chosen segment ids to build a comma-joined list of their codes.
        ''' Segment2 to Segment5 become writable only once ZoomLevel reaches their level.
        ''' </summary>
        <ReportRequiredSegment(SegmentPriorityLevel.Level1)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level1, 3,
                         "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
                         "FROM [gl].[Segment] WHERE [SegmentId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Segment1 As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)

        <ReportRequiredSegment(SegmentPriorityLevel.Level2)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level2, 4,
                         "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
                         "FROM [gl].[Segment] WHERE [SegmentId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Segment2 As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)

        <ReportRequiredSegment(SegmentPriorityLevel.Level3)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level3, 5,
                         "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
                         "FROM [gl].[Segment] WHERE [SegmentId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Segment3 As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)

        <ReportRequiredSegment(SegmentPriorityLevel.Level4)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level4, 6,
                         "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
                         "FROM [gl].[Segment] WHERE [SegmentId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Segment4 As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)

        <ReportRequiredSegment(SegmentPriorityLevel.Level5)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level5, 7,
                         "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] " &
                         "FROM [gl].[Segment] WHERE [SegmentId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Segment5 As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)

        ''' <summary>
        ''' The template returns the name of the deepest segment level that has a non-empty mask and
        ''' an id no greater than {0}. For example, if {0} is 4 and only levels 1 to 3 have masks,
        ''' the highest qualifying id is 3, so level 3's name is shown.
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountZoomLookUpEdit", ParameterControlCategory.Sorting, 1,
                         "DECLARE @Output NVARCHAR(255) " &
                         "SELECT TOP 1 @Output = SegmentName FROM [gl].[SegmentLevel] WHERE SegmentMask <> '' AND ((SegmentLevelId = {0}) OR (SegmentLevelId < {0})) ORDER BY SegmentLevelId DESC;" &
                         "SELECT @Output")>
        Public Property ZoomLevel As Integer
            Get
                Return GetProperty(_ZoomLevelProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ZoomLevelProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ZoomLevelProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ZoomLevel)

        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8)>
        Public Property IncludeZero As Boolean
            Get
                Return GetProperty(_IncludeZeroProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeZeroProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IncludeZeroProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeZero)

        ''' <summary>
        ''' Starts as False and is not among the values GetReportData sends to the procedure.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9)>
        Public Property UseAlternativeCode As Boolean
            Get
                Return GetProperty(_UseAlternativeCodeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseAlternativeCodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _UseAlternativeCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseAlternativeCode)

        ''' <summary>
        ''' Overrides the base write-only input and stores whatever it receives in AccountId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                AccountId = value
            End Set
        End Property

#End Region

#Region "New Properties"

        ''' <summary>
        ''' Offers the TrialBalanceReportSortOrder values through an enumeration lookup control.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TrialBalanceReportSortOrder), 0)>
        Public Property SortOrder() As TrialBalanceReportSortOrder
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(value As TrialBalanceReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of TrialBalanceReportSortOrder) = _
            RegisterProperty(Of TrialBalanceReportSortOrder)(Function(c) c.SortOrder)

        Public Property Period As Integer Implements IFinancialPeriod.Period
            Get
                Return GetProperty(_PeriodProperty)
            End Get
            Set(value As Integer)
                SetProperty(_PeriodProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PeriodProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Period)

        ''' <summary>
        ''' A change runs UpdatePeriodChoice, and the constructor runs that rule explicitly before
        ''' all other rules.
        ''' </summary>
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IFinancialPeriod.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = _
            RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

#Region "Currency Properties & Fields"

        ''' <summary>
        ''' A change triggers UpdateCurrencyDetails, which reloads the details and may reset
        ''' ValuationMethod. The dependent-property link then reruns the ValuationMethod rules.
        ''' </summary>
        Public Property Currency As Integer Implements ICurrencyReport.Currency
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Currency)

        ''' <summary>
        ''' Private, so it can only be reached through the ICurrencyReport interface or from inside
        ''' this class.
        ''' </summary>
        Private ReadOnly Property CurrencyDetails As CurrencyDetailInfo Implements ICurrencyReport.CurrencyDetails
            Get
                ' Loads the details for the current Currency on first use. Later Currency changes
                ' reload them through UpdateCurrencyDetails, so the cached value follows Currency.
                If FieldManager.FieldExists(_CurrencyDetailsProperty) = False Then
                    LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(Currency))
                End If
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = _
            RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.CurrencyDetails)

        ''' <summary>
        ''' Writable only for a non-base currency. A change reruns UpdateExchangeRate, which takes
        ''' the matching rate from CurrencyDetails.
        ''' </summary>
        Public Property ValuationMethod As CurrencyValuationMethod Implements ICurrencyReport.ValuationMethod
            Get
                Return GetProperty(_ValuationMethodProperty)
            End Get
            Set(value As CurrencyValuationMethod)
                SetProperty(_ValuationMethodProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ValuationMethodProperty As PropertyInfo(Of CurrencyValuationMethod) = _
            RegisterProperty(Of CurrencyValuationMethod)(Function(c) c.ValuationMethod)

        ''' <summary>
        ''' Writable only when ValuationMethod is CustomExchangeRate. Under any other method
        ''' UpdateExchangeRate overwrites it with a rate from CurrencyDetails.
        ''' </summary>
        Public Property ExchangeRate As Decimal Implements ICurrencyReport.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)

#End Region

#End Region

#End Region

#End Region

#Region "Business Methods"

#Region "Common"

        ''' <summary>
        ''' Delegates to the base factory, passing the report name Trial Balance together with the
        ''' caller's template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As TrialBalanceReportPlatform
            Return GetObject("Trial Balance", defaultTemplate)
        End Function

        ''' <summary>
        ''' Runs the report procedure on a platform connection and returns its results as a DataSet
        ''' whose tables are named Company and TrialBalance.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using connMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(connMgr.Connection, "[rpt].[TrialBalance]")
                    ' Each filter string, including an untouched "-2" default from the
                    ' constructor, is passed unchanged as a table-valued parameter.
                    cmd.Parameters.AddTableParameter("@AccountType", Me.AccountTypes)
                    cmd.Parameters.AddTableParameter("@Segment1", Me.Segment1)
                    cmd.Parameters.AddTableParameter("@Segment2", Me.Segment2)
                    cmd.Parameters.AddTableParameter("@Segment3", Me.Segment3)
                    cmd.Parameters.AddTableParameter("@Segment4", Me.Segment4)
                    cmd.Parameters.AddTableParameter("@Segment5", Me.Segment5)
                    ' The zoom level is sent as a plain integer, the same value that decides which
                    ' segment filters are editable.
                    cmd.Parameters.AddWithValue("@SegmentLevel", Me.ZoomLevel)
                    cmd.Parameters.AddWithValue("@EndPeriodId", Me.Period)
                    cmd.Parameters.AddWithValue("@IncludeZero", Me.IncludeZero)
                    Return LoadDataSet(cmd, "Company", "TrialBalance")
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Extends the base parameter dictionary with a CurrentMonth caption for the chosen period.
        ''' </summary>
        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)
            Dim parameters = New Dictionary(Of String, Object)
            ' Replaces the freshly created dictionary, so the entries returned are the base
            ' class's entries plus the one added below.
            parameters = MyBase.GetParameters
            Dim periodParameter As New Dictionary(Of String, Object)
            periodParameter.Add("@PeriodId", Me.Period)
            ' Builds the caption as the period's Description, a space, and the year of its EndDate
            ' cast to four characters. For example, a description of March yields March followed
            ' by that four-digit year.
            Dim periodDescription = ScalarCommand.Execute(Of String)(String.Format("SELECT {0} + ' ' + cast(Year({1}) as char(4)) FROM {2} WHERE ({3} = @PeriodId) ",
                                                                                   "Description", "EndDate", "[gl].[Period]", "PeriodId"), _
                                                                                   periodParameter)

            ' Dictionary.Add throws if the base parameters already contain a CurrentMonth key.
            parameters.Add("CurrentMonth", periodDescription)

            Return parameters
        End Function

#End Region

#Region "Common - Overridable"

        ''' <summary>
        ''' Gates edits on the current choices so the parameter form cannot set values that the
        ''' other settings make meaningless.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' While IsSerialized is true every property is writable, and the gates below apply
            ' only otherwise.
            If IsSerialized Then Return True

            Select Case propertyName
                Case _PeriodProperty.Name
                    Return (PeriodChoice = FinancialPeriodAndDateChoice.Custom)
                ' Segment1 falls through to the base check. With ZoomLevel 3, for example,
                ' Segment2 and Segment3 are writable while Segment4 and Segment5 are not.
                Case _Segment2Property.Name
                    Return (ZoomLevel >= 2)
                Case _Segment3Property.Name
                    Return (ZoomLevel >= 3)
                Case _Segment4Property.Name
                    Return (ZoomLevel >= 4)
                Case _Segment5Property.Name
                    Return (ZoomLevel >= 5)
                Case _ValuationMethodProperty.Name
                    ' Reads CurrencyDetails, which loads the currency details on first access if
                    ' they are not yet present.
                    Return (Not CurrencyDetails.IsBaseCurrency)
                Case _ExchangeRateProperty.Name
                    Return (ValuationMethod = CurrencyValuationMethod.CustomExchangeRate)
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select

        End Function

#End Region

#End Region

#Region "Validation"

        ''' <summary>
        ''' Rules run when their property changes. The dependent-property link makes a Currency
        ''' change also rerun the ValuationMethod rule, so the exchange rate is refreshed after the
        ''' currency details.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                .AddRule(Of IFinancialPeriod)(AddressOf CommonRules.ValidFinancialPeriod, _PeriodProperty)
                .AddRule(Of TrialBalanceReportPlatform)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
                .AddRule(Of TrialBalanceReportPlatform)(AddressOf UpdateCurrencyDetails, _CurrencyProperty)
                .AddRule(Of TrialBalanceReportPlatform)(AddressOf UpdateExchangeRate, _ValuationMethodProperty)
                .AddDependentProperty(_CurrencyProperty, _ValuationMethodProperty)
            End With

        End Sub

        ''' <summary>
        ''' BypassPropertyChecks lets the shared routine set properties without the CanWriteProperty
        ''' gates. This matters because Period is locked unless PeriodChoice is Custom.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As TrialBalanceReportPlatform,
                                                 ByVal e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function
        ''' <summary>
        ''' Uses LoadProperty, which does not fire rules. Forcing Average for the base currency
        ''' therefore relies on the dependent ValuationMethod rule to update the rate.
        ''' </summary>
        Private Shared Function UpdateCurrencyDetails(ByVal target As TrialBalanceReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            target.LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(target.Currency))
            If target.CurrencyDetails.IsBaseCurrency Then target.LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            Return True
        End Function
        ''' <summary>
        ''' Picks the rate matching the valuation method from the current currency details. For
        ''' example, Buy copies BuyRate into ExchangeRate.
        ''' </summary>
        Private Shared Function UpdateExchangeRate(ByVal target As TrialBalanceReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim Rate As Decimal
            Select Case target.ValuationMethod
                Case CurrencyValuationMethod.Average
                    Rate = target.CurrencyDetails.AverageRate
                Case CurrencyValuationMethod.Buy
                    Rate = target.CurrencyDetails.BuyRate
                Case CurrencyValuationMethod.Sell
                    Rate = target.CurrencyDetails.SellRate
                ' Any other method, such as CustomExchangeRate, leaves the existing rate untouched
                ' so a value the user typed survives.
                Case Else
                    Return True
            End Select

            target.LoadProperty(_ExchangeRateProperty, Rate)
            Return True
        End Function

#End Region

#Region "Constructors & Initialisers"

        ''' <summary>
        ''' Sets defaults through LoadProperty, which runs no rules, and then checks the rules
        ''' explicitly so the derived values are filled in.
        ''' </summary>
        Sub New()
            ' Every filter starts at the same "-2" value, and GetReportData passes it as-is if the
            ' user changes nothing.
            LoadProperty(_AccountTypesProperty, "-2")
            LoadProperty(_Segment1Property, "-2")
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_IncludeZeroProperty, False)
            LoadProperty(_UseAlternativeCodeProperty, False)
            LoadProperty(_SortOrderProperty, TrialBalanceReportSortOrder.AccountCode)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' Starts the zoom at the Id of the first entry in the account zoom lookup list.
            LoadProperty(_ZoomLevelProperty,
                         AccountZoomLookupInfoList.GetList.FirstOrDefault.Id)
            LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetBaseCurrency.Id)
            LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
            ' Must come after Currency is loaded, because the CurrencyDetails getter loads the
            ' details for whatever Currency holds at this point.
            LoadProperty(_ExchangeRateProperty, CurrencyDetails.AverageRate)
            ' The period-choice rule runs first so that any Period it derives is in place before
            ' the full rule check validates the period.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

#End Region

    End Class

#End Region

End Namespace
