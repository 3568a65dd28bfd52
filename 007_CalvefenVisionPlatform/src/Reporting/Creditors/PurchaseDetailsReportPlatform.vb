' Holds the filters for a purchase details report and fetches its data. The filters are kept as
' CSLA managed properties: four id-list strings for suppliers, supplier groups, sort codes and
' analysis codes, plus a project, a date range with its period choice, grouping and sorting. The
' constructor loads defaults and then runs the validation rules. CanWriteProperty and the rules
' keep the dependent fields in step: the dates and IncludeSubProject are locked or cleared
' depending on PeriodChoice and Project. GetReportData sends the filters to
' [rpt].[PurchaseDetails] and returns the result as tables named Company and PurchaseDetailed.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Creditors

  <Serializable()>
  Public Class PurchaseDetailsReportPlatform

    Inherits ReportingBusinessBase(Of PurchaseDetailsReportPlatform)
    Implements IDateRange


#Region " Properties and Methods "


#Region " Properties "

    ''' <summary>
    ''' The lambda ties the PropertyInfo name to "GroupBy", so name comparisons such as those in
    ''' CanWriteProperty follow the property itself.
    ''' </summary>
    Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of PurchaseDetailedReportGroupBy) = _
          RegisterProperty(Of PurchaseDetailedReportGroupBy)(Function(c) c.GroupBy)
    ''' <summary>
    ''' Free format Group By for processing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(PurchaseDetailedReportGroupBy), 0)>
    Public Property GroupBy As PurchaseDetailedReportGroupBy
      Get
        Return GetProperty(_GroupByProperty)
      End Get
      Set(ByVal Value As PurchaseDetailedReportGroupBy)
        ' SetProperty goes through CanWriteProperty below and then checks the rules registered for
        ' this property.
        SetProperty(_GroupByProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of PurchaseDetailedReportSortBy) = _
          RegisterProperty(Of PurchaseDetailedReportSortBy)(Function(c) c.SortBy)
    ''' <summary>
    ''' Free format Sort By for processing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(PurchaseDetailedReportSortBy), 1)>
    Public Property SortBy As PurchaseDetailedReportSortBy
      Get
        Return GetProperty(_SortByProperty)
      End Get
      Set(ByVal Value As PurchaseDetailedReportSortBy)
        SetProperty(_SortByProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _ShowTransactionLinesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactionLines)
    ''' <summary>
    ''' Show the lines of the transactions in the report 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Default is true (lines shown).</remarks>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9)> _
    Public Property ShowTransactionLines As Boolean
      Get
        Return GetProperty(_ShowTransactionLinesProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_ShowTransactionLinesProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' This is the property passed to AddFinancialDateRangeRules, with UpdatePeriodChoice as its
    ''' handler; the constructor starts it at CurrentPeriod.
    ''' </summary>
    Protected Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

    Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
      Get
        Return GetProperty(_PeriodChoiceProperty)
      End Get
      Set(ByVal value As FinancialPeriodAndDateChoice)
        SetProperty(_PeriodChoiceProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    ''' <summary>
    ''' Start period from which the transactions will be selected.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StartDate() As DateTime Implements IDateRange.StartDate
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(ByVal Value As DateTime)
        ' CanWriteProperty refuses this write unless PeriodChoice is Custom, so other period
        ' choices leave the date to the rules.
        SetProperty(_StartDateProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    ''' <summary>
    ''' End period up to which the transactions will be selected.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EndDate() As DateTime Implements IDateRange.EndDate
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal Value As DateTime)
        SetProperty(_EndDateProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' The SQL in the attribute receives the selected ids at {0} and folds their codes into one
    ''' comma-separated string. COALESCE(NULL + ',', '') gives an empty prefix for the first row, so
    ''' codes A then B yield "A,B" with no leading comma.
    ''' </summary>
    Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Supplier)
    ''' <summary>
    ''' The Reference of Supplier.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, 
"DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")> _
    Public Property Supplier() As String
      Get
        Return GetProperty(_SupplierProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_SupplierProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _SupplierGroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierGroup)
    ''' <summary>
    ''' Selects transactions related by type of Supplier Group.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, 
"DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output")> _
    Public Property SupplierGroup() As String
      Get
        Return GetProperty(_SupplierGroupProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_SupplierGroupProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
    ''' <summary>
    ''' Selects transactions related by type of SortCode.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, 
"DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
    Public Property SortCode() As String
      Get
        Return GetProperty(_SortCodeProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_SortCodeProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
    ''' <summary>
    ''' Selects transactions related by type of AnalysisCode.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierAnalysisCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, 
"DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});SELECT @Output")> _
    Public Property AnalysisCode() As String
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_AnalysisCodeProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' A value of zero or less counts as no project, both in CanWriteProperty and in ValidProject.
    ''' The attribute SQL shows a single project as its code followed by its name in brackets.
    ''' </summary>
    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
    ''' <summary>
    ''' Selects transactions related by type of Project.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 7, 
"DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")> _
    Public Property Project() As Integer
      Get
        Return GetProperty(_ProjectProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(_ProjectProperty, Value)
      End Set
    End Property
    ''' <summary>
    ''' This flag is writable only while Project is above zero, and ValidProject resets it to False
    ''' otherwise.
    ''' </summary>
    Public Shared _IncludeSubProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProject)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8)>
    Public Property IncludeSubProject() As Boolean
      Get
        Return GetProperty(_IncludeSubProjectProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_IncludeSubProjectProperty, Value)
      End Set
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Include Sub Project is only writable when a project is selected, and the dates only for a custom period choice.
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

      ' Returning True before the other checks lets every property be written while IsSerialized
      ' holds, so the locks below do not block those writes.
      If Me.IsSerialized Then
        Return True
      End If

      ' For example, with Project = 0 any write to IncludeSubProject is refused here.
      If propertyName.Equals(_IncludeSubProjectProperty.Name) AndAlso Project <= 0 Then
        Return False
      End If

      ' Both dates stay read-only for any PeriodChoice other than Custom.
      If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
        If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
          Return False
        End If
      End If

      ' Properties that pass these checks still go through the base authorization.
      Return MyBase.CanWriteProperty(propertyName)

    End Function

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      With ValidationRules
        ' Registers the shared date range rules over StartDate, EndDate and PeriodChoice, with
        ' UpdatePeriodChoice as the callback that reacts to a change of period choice.
        CommonRules.AddFinancialDateRangeRules(Of PurchaseDetailsReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _
                                               _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
        ' ValidProject never fails. It is used for its side effect on IncludeSubProject whenever
        ' Project's rules are checked.
        .AddRule(Of PurchaseDetailsReportPlatform)(AddressOf ValidProject, _ProjectProperty)
        ' Links IncludeSubProject and Project, so checking one also runs the other's rules and
        ' ValidProject can reset the flag.
        .AddDependentProperty(_IncludeSubProjectProperty, _ProjectProperty)

      End With

    End Sub

    Private Shared Function UpdatePeriodChoice(ByVal target As PurchaseDetailsReportPlatform, _
                                           ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' BypassPropertyChecks lets the shared routine set StartDate and EndDate even though
      ' CanWriteProperty locks them outside the Custom choice.
      Using target.BypassPropertyChecks
        Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
      End Using

    End Function

    ''' <summary>
    ''' Validate that a project is selected first before including a sub project.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ValidProject(ByVal target As PurchaseDetailsReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' LoadProperty writes without the write check or a new rule pass, so clearing the flag
      ' cannot re-enter this rule. For example, Project = -1 with the flag True leaves the flag
      ' False, and the object stays valid.
      If target.Project <= 0 Then target.LoadProperty(_IncludeSubProjectProperty, False)
      Return True
    End Function


#End Region

#End Region

    ''' <summary>
    ''' Asks the base GetObject for the report registered as "Purchase Details", using the given
    ''' template.
    ''' </summary>
    Public Shared Function GetReport(ByVal defaultTemplate As String) As PurchaseDetailsReportPlatform

      Return GetObject("Purchase Details", defaultTemplate)

    End Function


    Public Sub New()

      MyBase.New()
      ' LoadProperty sets these defaults without write checks or rules. That matters because
      ' PeriodChoice is not yet loaded and the rules have not run.
      LoadProperty(_AnalysisCodeProperty, "-2")
      LoadProperty(_SupplierGroupProperty, "-2")
      LoadProperty(_SupplierProperty, "-2")
      LoadProperty(_SortCodeProperty, "-2")
      LoadProperty(_GroupByProperty, PurchaseDetailedReportGroupBy.None)
      LoadProperty(_SortByProperty, PurchaseDetailedReportSortBy.TransactionNumber)
      ' Starting at CurrentPeriod keeps the dates read-only until Custom is chosen.
      LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
      LoadProperty(_IncludeSubProjectProperty, False)
      LoadProperty(_ShowTransactionLinesProperty, True)
      ' Running the PeriodChoice rules first lets UpdatePeriodChoice act on the default choice
      ' before the full pass checks every rule, including the date range ones.
      ValidationRules.CheckRules(_PeriodChoiceProperty)
      ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Runs procedure rptPurchaseDetails that returns two datasets (headers and details).
    ''' </summary>
    ''' <returns>One data set with two tables (header and details)</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetReportData() As DataSet

      ' The Using blocks dispose the command first and then the connection manager, after
      ' LoadDataSet has read all results.
      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command As SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[PurchaseDetails]")

          ' The four id-list strings go through the AddTableParameter extension; the constructor
          ' starts each of them as "-2".
          command.Parameters.AddTableParameter("@SupplierId", Me.Supplier)
          command.Parameters.AddTableParameter("@GroupId", Me.SupplierGroup)
          command.Parameters.AddTableParameter("@SortCodeId", Me.SortCode)
          command.Parameters.AddTableParameter("@AnalysisCodeId", Me.AnalysisCode)
          command.Parameters.AddWithValue("@StartDate", Me.StartDate)
          command.Parameters.AddWithValue("@EndDate", Me.EndDate)
          ' A project value of zero or less is sent as is, and IncludeSubProject is then False
          ' because of ValidProject.
          command.Parameters.AddWithValue("@ProjectId", Me.Project)
          command.Parameters.AddWithValue("@IncludeSubProject", Me.IncludeSubProject)
          ' LoadDataSet receives the table names Company and PurchaseDetailed, in the order
          ' matching the procedure's result sets.
          Return LoadDataSet(command, "Company", "PurchaseDetailed")

        End Using
      End Using
    End Function

    ''' <summary>
    ''' The integer values of these members are what GroupBy stores; the constructor starts it at
    ''' None.
    ''' </summary>
    Public Enum PurchaseDetailedReportGroupBy As Integer
      None = 0
      Supplier = 1
      SupplierGroup = 2
      AnalysisCode = 3
      Project = 4
    End Enum

    ''' <summary>
    ''' SortBy starts at TransactionNumber.
    ''' </summary>
    Public Enum PurchaseDetailedReportSortBy As Integer
      TransactionNumber = 0
      TransactionDate = 1
    End Enum

  End Class

End Namespace
