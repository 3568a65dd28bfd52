' Holds the parameters of the chart of accounts report and runs the report's stored procedure to
' fetch its data. Each filter property carries a ReportParameter attribute naming its editor
' control, its category and a position number. For id-list filters the attribute also holds a SQL
' snippet whose {0} receives the chosen ids and returns their names or codes joined by commas. The
' constructor seeds every filter with "-2", the sort order with AccountCode and IncludeInactive
' with False, then runs the validation rules. GetReportData passes the filters to
' [rpt].[ChartOfAccounts] and loads the result into a DataSet.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger.Segment
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.GeneralLedger

    <Serializable()>
    Public Class ChartOfAccountsReportPlatform
        Inherits ReportingBusinessBase(Of ChartOfAccountsReportPlatform)

#Region " Constants "

        ''' <summary>
        ''' Sort choices offered by the enumeration editor. Members without explicit values take 0,
        ''' 1 and 2 in order, so the default, AccountCode, is 0.
        ''' </summary>
        Enum ChartOfAccountsReportSortOrder
            AccountCode
            AccountDescription
            AccountType
        End Enum

#End Region

#Region " Properties and Methods "

        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountId)

        Public Property AccountId() As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property

        'combo Control
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of ChartOfAccountsReportSortOrder) = RegisterProperty(Of ChartOfAccountsReportSortOrder)(Function(c) c.SortOrder)

        ''' <summary>
        ''' Shown under the sorting category by an enumeration editor that takes its choices from
        ''' the ChartOfAccountsReportSortOrder type.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ChartOfAccountsReportSortOrder), 0, "")>
        Public Property SortOrder() As ChartOfAccountsReportSortOrder
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As ChartOfAccountsReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AccountTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypes)

        ''' <summary>
        ''' Required, so an empty value fails validation. The attached SQL turns the ids placed into
        ''' {0} into one comma-separated string of account type names; COALESCE keeps a comma from
        ''' appearing before the first name.
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Name] FROM [gl].[AccountType] WHERE [AccountTypeId] IN ({0}); SELECT @Output")>
        Public Property AccountTypes() As String
            Get
                Return GetProperty(_AccountTypesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountTypesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)

        ''' <summary>
        ''' Each of the five segment filters follows this pattern: the attribute pair ties it to one
        ''' SegmentPriorityLevel and uses the segment checked combo, and its SQL joins the
        ''' SegmentCode values of the chosen ids with commas.
        ''' </summary>
        <ReportRequiredSegment(SegmentPriorityLevel.Level1)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level1, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment1() As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)

        <ReportRequiredSegment(SegmentPriorityLevel.Level2)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level2, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment2() As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)

        <ReportRequiredSegment(SegmentPriorityLevel.Level3)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level3, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment3() As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)

        <ReportRequiredSegment(SegmentPriorityLevel.Level4)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level4, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment4() As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)

        <ReportRequiredSegment(SegmentPriorityLevel.Level5)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, SegmentPriorityLevel.Level5, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment5() As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

        ''' <summary>
        ''' Edited with a plain check box under filtering. It is passed to the procedure as a single
        ''' value, not as a table parameter.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 6, "")>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Overrides the base class's write-only SourceList so that an incoming value becomes the
        ''' AccountId filter, set through SetProperty.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(ByVal value As String)
                AccountId = value
            End Set
        End Property


        Public Sub New()

            ' LoadProperty stores these starting values without running rules or raising change
            ' notifications, so every id filter starts at "-2" and nothing is marked as changed.
            LoadProperty(_AccountIdProperty, "-2")
            LoadProperty(_AccountTypesProperty, "-2")
            LoadProperty(_Segment1Property, "-2")
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_IncludeInactiveProperty, False)
            LoadProperty(_SortOrderProperty, ChartOfAccountsReportSortOrder.AccountCode)

            ' Rules run once after all defaults are loaded, because LoadProperty skipped them.
            ' This sets the broken-rule state before any edit is made.
            ValidationRules.CheckRules()
        End Sub


#End Region

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ChartOfAccountsReportPlatform
            ' Delegates to the inherited GetObject with the fixed title "Chart of Accounts" and
            ' the caller's template.
            Return GetObject("Chart of Accounts", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The command for the stored procedure is built by
                ' ConnectionManager.CreateReportCommand on the platform connection opened above,
                ' and both are disposed on exit.
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ChartOfAccounts]")

                    ' Each filter string, the "-2" defaults included, goes to the procedure
                    ' unchanged as a table parameter. SortOrder is not among the parameters sent
                    ' here.
                    cmd.Parameters.AddTableParameter("@AccountId", AccountId)
                    cmd.Parameters.AddTableParameter("@AccountType", AccountTypes)
                    cmd.Parameters.AddTableParameter("@Segment1", Segment1)
                    cmd.Parameters.AddTableParameter("@Segment2", Segment2)
                    cmd.Parameters.AddTableParameter("@Segment3", Segment3)
                    cmd.Parameters.AddTableParameter("@Segment4", Segment4)
                    cmd.Parameters.AddTableParameter("@Segment5", Segment5)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' The DataSet is filled while the connection is still open, and the two names
                    ' label the tables loaded from the procedure's results.
                    Return LoadDataSet(cmd, "Company", "ChartOfAccounts")
                End Using

            End Using
        End Function
    End Class

End Namespace
