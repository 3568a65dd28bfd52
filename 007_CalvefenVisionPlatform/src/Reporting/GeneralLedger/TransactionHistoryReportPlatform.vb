' Holds the parameters for a transaction history report over general ledger accounts and turns
' them into a call to the stored procedure [rpt].[AccountTransactionHistory], which returns three
' tables. The constructor seeds every string filter with "-2", turns the flags off and picks the
' current period. It then runs the validation rules so a new object starts in a checked state.
' ReportParameter attributes describe each editable value to the parameter UI. CanWriteProperty
' locks the period range unless PeriodChoice is Custom, and locks the project fields unless
' ShowProjectTransactionsOnly is on. The business rules validate the periods, react to a change of
' PeriodChoice and require a project while project filtering is on.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions


Namespace Reporting.GeneralLedger
    ''' <summary>
    ''' Implements IFinancialPeriodRange so the shared ValidFinancialPeriod and
    ''' FinancialPeriodAndDateChoiceChange rules can work on this object through the PeriodChoice,
    ''' StartPeriod and EndPeriod members.
    ''' </summary>
    <Serializable()>
    Public Class TransactionHistoryReportPlatform
        Inherits ReportingBusinessBase(Of TransactionHistoryReportPlatform)
        Implements IFinancialPeriodRange

#Region " Constructors "

        ''' <summary>
        ''' Defaults go in through LoadProperty, not the property setters, so CanWriteProperty is
        ''' not asked and no rules fire per value. Project is never loaded here, so it keeps the
        ''' Integer default 0. ProjectRequired still passes because the project flag starts off.
        ''' </summary>
        Public Sub New()
            LoadProperty(Of String)(_AccountIdProperty, "-2")
            LoadProperty(Of String)(_AccountTypesProperty, "-2")
            LoadProperty(Of String)(_Segment1Property, "-2")
            LoadProperty(Of String)(_Segment2Property, "-2")
            LoadProperty(Of String)(_Segment3Property, "-2")
            LoadProperty(Of String)(_Segment4Property, "-2")
            LoadProperty(Of String)(_Segment5Property, "-2")
            LoadProperty(Of Boolean)(_IncludeInactiveProperty, False)
            LoadProperty(Of Boolean)(_ShowAllAccountsProperty, False)
            LoadProperty(Of Boolean)(_ShowProjectTransactionsOnlyProperty, False)
            LoadProperty(Of Boolean)(_IncludeSubProjectsProperty, False)
            LoadProperty(Of TransactionHistoryReportSortOrder)(_SortOrderProperty, TransactionHistoryReportSortOrder.AccountCode)
            LoadProperty(Of TransactionHistoryReportGroupOrder)(_GroupByProperty, TransactionHistoryReportGroupOrder.None)
            LoadProperty(Of FinancialPeriodAndDateChoice)(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' Checking PeriodChoice first runs UpdatePeriodChoice against the CurrentPeriod
            ' default. The full pass on the next line then validates the start and end periods
            ' after that rule has run.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Properties "
        ''' <summary>
        ''' GetReportData never reads SortOrder or GroupBy, so they are not sent to the stored
        ''' procedure. They appear only as Sorting-category parameters.
        ''' </summary>
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of TransactionHistoryReportSortOrder) = RegisterProperty(Of TransactionHistoryReportSortOrder)(Function(c) c.SortOrder)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportSortOrder), 0, "")>
        Public Property SortOrder() As TransactionHistoryReportSortOrder
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As TransactionHistoryReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of TransactionHistoryReportGroupOrder) = RegisterProperty(Of TransactionHistoryReportGroupOrder)(Function(c) c.GroupBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportGroupOrder), 1, "")>
        Public Property GroupBy() As TransactionHistoryReportGroupOrder
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As TransactionHistoryReportGroupOrder)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Has no ReportParameter attribute. Changing it triggers UpdatePeriodChoice, and its value
        ''' decides whether StartPeriod and EndPeriod can be written at all.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IFinancialPeriodRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartPeriod)
        Public Property StartPeriod() As Integer Implements IFinancialPeriodRange.StartPeriod
            Get
                Return GetProperty(_StartPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StartPeriodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EndPeriod)
        Public Property EndPeriod() As Integer Implements IFinancialPeriodRange.EndPeriod
            Get
                Return GetProperty(_EndPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_EndPeriodProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountId)
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [AccountCode] FROM [gl].[AccountExpanded] WHERE [AccountId] IN ({0}); SELECT @Output")>
        Public Property AccountId() As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account type ids work the same way as AccountId, and the attribute's query returns the
        ''' type names joined with commas.
        ''' </summary>
        Private Shared ReadOnly _AccountTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypes)
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Name] FROM [gl].[AccountType] WHERE [AccountTypeId] IN ({0}); SELECT @Output")>
        Public Property AccountTypes() As String
            Get
                Return GetProperty(_AccountTypesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountTypesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level1)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level1, 5,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment1() As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level2)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level2, 6,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment2() As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level3)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level3, 7,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment3() As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level4)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level4, 8,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment4() As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level5)>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level5, 9,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")>
        Public Property Segment5() As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive, "Include Inactive GL Accounts")
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 10, "")>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _ShowAllAccountsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAllAccounts)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11, "")>
        Public Property ShowAllAccounts() As Boolean
            Get
                Return GetProperty(_ShowAllAccountsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowAllAccountsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gates the project filter. While it is off, CanWriteProperty refuses writes to Project
        ''' and IncludeSubProjects and resets both, and GetReportData leaves out their parameters.
        ''' Because of the dependent-property link, changing it re-runs the rules for Project.
        ''' </summary>
        Private Shared ReadOnly _ShowProjectTransactionsOnlyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowProjectTransactionsOnly)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 12, "")>
        Public Property ShowProjectTransactionsOnly() As Boolean
            Get
                Return GetProperty(_ShowProjectTransactionsOnlyProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowProjectTransactionsOnlyProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' 0 means no project is chosen. Unlike the list filters, the attribute's query matches a
        ''' single id with "=" and shows it as Code (Name).
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookupEdit", ParameterControlCategory.Filtering, 14,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only sent to the procedure, and only writable, while ShowProjectTransactionsOnly is on.
        ''' </summary>
        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 13, "")>
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property

#End Region

#Region " Report Properties and Methods "

        ''' <summary>
        ''' Write-only entry point that routes a source list into AccountId through its setter. The
        ''' value therefore goes through SetProperty, CanWriteProperty and the Required rule like
        ''' any other write.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                AccountId = value
            End Set
        End Property

        ''' <summary>
        ''' Choices shown by the SortOrder parameter control; AccountCode is the constructor's
        ''' default.
        ''' </summary>
        Public Enum TransactionHistoryReportSortOrder
            AccountCode
            AccountDescription
        End Enum

        ''' <summary>
        ''' Choices for GroupBy; None is the constructor's default.
        ''' </summary>
        Public Enum TransactionHistoryReportGroupOrder
            None
            AccountType
        End Enum

#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access & Retrieval "

        ''' <summary>
        ''' Delegates to the base factory, passing the report's title and the caller's template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As TransactionHistoryReportPlatform
            Return ReportingBusinessBase(Of TransactionHistoryReportPlatform).GetObject("Transaction History", defaultTemplate)
        End Function

        ''' <summary>
        ''' Builds the procedure call from the current property values and returns the loaded
        ''' DataSet. The nested Using blocks dispose the command and the connection manager after
        ''' LoadDataSet returns or throws.
        ''' </summary>
        Public Overrides Function GetReportData() As System.Data.DataSet

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[AccountTransactionHistory]")
                    ' The string-list filters go in through AddTableParameter; the scalar flags
                    ' and period ids go in through AddWithValue.
                    cm.Parameters.AddTableParameter("@AccountId", AccountId)

                    cm.Parameters.AddTableParameter("@AccountType", AccountTypes)

                    cm.Parameters.AddTableParameter("@Segment1", Segment1)
                    cm.Parameters.AddTableParameter("@Segment2", Segment2)
                    cm.Parameters.AddTableParameter("@Segment3", Segment3)
                    cm.Parameters.AddTableParameter("@Segment4", Segment4)
                    cm.Parameters.AddTableParameter("@Segment5", Segment5)

                    cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    cm.Parameters.AddWithValue("@ShowAllAccounts", ShowAllAccounts)

                    cm.Parameters.AddWithValue("@StartPeriodId", StartPeriod)
                    cm.Parameters.AddWithValue("@EndPeriodId", EndPeriod)

                    ' When project filtering is off, @ProjectId and @IncludeSubProjects are left
                    ' off the command entirely rather than sent as 0 and False.
                    If ShowProjectTransactionsOnly Then
                        cm.Parameters.AddWithValue("@ProjectId", Project)
                        cm.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)
                    End If

                    ' The three names label the result sets in the order the procedure returns
                    ' them.
                    Return LoadDataSet(cm, {"Company", "Account", "AccountTransactions"})

                End Using
            End Using

        End Function

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Decides per property whether outside code may write it, and for project fields it also
        ''' changes state as it answers.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' When IsSerialized is set, every property is writable and neither the lock nor the
            ' reset below applies.
            If IsSerialized Then Return True


            ' Example: with PeriodChoice = CurrentPeriod, asking about StartPeriod returns False.
            ' The range can then change only through LoadProperty or the period-choice rule, which
            ' runs under BypassPropertyChecks.
            If (propertyName = _StartPeriodProperty.Name OrElse
                propertyName = _EndPeriodProperty.Name) AndAlso
                PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                Return False
            End If

            ' Merely asking whether Project or IncludeSubProjects is writable while the flag is
            ' off clears both values. LoadProperty does this without running rules, so turning the
            ' flag off and then probing either property drops a previously chosen project.
            If Not ShowProjectTransactionsOnly AndAlso
               (propertyName = _ProjectProperty.Name OrElse
                propertyName = _IncludeSubProjectsProperty.Name) Then

                LoadProperty(_IncludeSubProjectsProperty, False)
                LoadProperty(_ProjectProperty, 0)

                Return False
            End If

            ' All other properties, and the project fields while the flag is on, fall back to the
            ' base class's decision.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Rules added here run on top of the base class's rules. The order of these lines sets
        ''' which rules attach to which property.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' The same shared rule covers both ends of the period range, reading them through
                ' IFinancialPeriodRange.
                .AddRule(Of IFinancialPeriodRange)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidFinancialPeriod, _StartPeriodProperty)
                .AddRule(Of IFinancialPeriodRange)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidFinancialPeriod, _EndPeriodProperty)

                ' Runs whenever PeriodChoice is checked, including the constructor's explicit
                ' check of that property.
                .AddRule(Of TransactionHistoryReportPlatform)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
                .AddRule(Of TransactionHistoryReportPlatform)(AddressOf ProjectRequired, _ProjectProperty)

                ' Makes a change to ShowProjectTransactionsOnly re-check Project. Example:
                ' switching the flag on while Project is 0 immediately raises "A project is
                ' required".
                .AddDependentProperty(_ShowProjectTransactionsOnlyProperty, _ProjectProperty)

            End With
        End Sub

        ''' <summary>
        ''' BypassPropertyChecks lets the shared rule write StartPeriod and EndPeriod even though
        ''' CanWriteProperty would refuse them when PeriodChoice is not Custom. The Using block ends
        ''' the bypass when the call returns or throws.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As TransactionHistoryReportPlatform, e As RuleArgs) As Boolean

            Using target.BypassPropertyChecks
                Return Calvefen.Vision.Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using

        End Function

        ''' <summary>
        ''' Fails only when the flag is on and Project is still 0. Any non-zero id passes, and with
        ''' the flag off any value passes.
        ''' </summary>
        Private Shared Function ProjectRequired(ByVal target As TransactionHistoryReportPlatform, ByVal e As RuleArgs) As Boolean

            If target.ShowProjectTransactionsOnly AndAlso target.Project = 0 Then
                e.Description = "A project is required"
                Return False
            End If

            Return True
        End Function

#End Region

    End Class

End Namespace
