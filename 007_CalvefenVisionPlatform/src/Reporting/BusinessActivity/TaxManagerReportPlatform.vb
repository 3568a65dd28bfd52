Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.BusinessActivity
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.BusinessActivity

#Region " Tax Manager Detail Report "

  ''' <summary>
  ''' Parameters for the tax detail report: one tax period, a list of tax codes and two options.
  ''' </summary>
  <Serializable()>
  Public Class TaxManagerDetailReportPlatform
    Inherits ReportingBusinessBase(Of TaxManagerDetailReportPlatform)

    ''' <summary>
    ''' Get or Set the TaxPeriod.
    ''' This property is required.
    ''' </summary>
    ''' <value>Returns a <see cref="System.Int32"/> sorce list id.</value>
    Private Shared ReadOnly _TaxPeriodProperty As PropertyInfo(Of Integer) _
              = RegisterProperty(Of Integer)(Function(c) c.TaxPeriod)
    ''' <summary>
    ''' {0} is replaced with the selected TaxPeriodId to build the display text of this parameter.
    ''' TOP 1 keeps the output to a single description.
    ''' </summary>
    <Required()>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.PeriodLookUpEdit",
                    ParameterControlCategory.Filtering, 0,
                    "DECLARE @Output NVARCHAR(255) SELECT TOP 1 @Output = [Description] FROM [ba].[TaxPeriod] WHERE [TaxPeriodId] = {0};SELECT @Output")>
    Public Property TaxPeriod() As Integer
      Get
        Return GetProperty(_TaxPeriodProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(_TaxPeriodProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Get or Set the Tax Code.
    ''' <para>Note: This method requires a <b>comma seperated string</b> of TaxCodeIds i.e 1,2,7,5</para>
    ''' </summary>
    ''' <value>String of integer values in a comma delimited form</value>
    Private Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of String) _
              = RegisterProperty(Of String)(Function(c) c.TaxCodeId, "Tax Code")
    ''' <summary>
    ''' The comma list is placed inside IN ({0}). COALESCE joins the matching codes, so codes A and
    ''' B give "A,B".
    ''' </summary>
    <Required()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TaxCodeCheckedComboBoxEdit",
                     ParameterControlCategory.Filtering, 1,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[TaxCode] WHERE [TaxCodeId] IN ({0});SELECT @Output")>
    Public Property TaxCodeId() As String
      Get
        Return GetProperty(_TaxCodeIdProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_TaxCodeIdProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Get or Set to show Transactions
    ''' </summary>
    ''' <value>Returns a <see cref="System.Boolean"/> value.</value>
    Private Shared ReadOnly _ShowTransactionsProperty As PropertyInfo(Of Boolean) _
              = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactions)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit",
                     ParameterControlCategory.Options, 0)>
    Public Property ShowTransactions() As Boolean
      Get
        Return GetProperty(_ShowTransactionsProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_ShowTransactionsProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Get or Set to use Cash Accounting
    ''' </summary>
    ''' <value>Returns a <see cref="System.Boolean"/> value.</value>
    Private Shared ReadOnly _UseCashAccountingProperty As PropertyInfo(Of Boolean) _
              = RegisterProperty(Of Boolean)(Function(c) c.UseCashAccounting)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit",
                     ParameterControlCategory.Options, 1)>
    Public Property UseCashAccounting() As Boolean
      Get
        Return GetProperty(_UseCashAccountingProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_UseCashAccountingProperty, Value)
      End Set
    End Property

#Region " Factory Methods "

    Public Overloads Shared Function GetReport(ByVal defaultTemplate As String) As TaxManagerDetailReportPlatform
      Return ReportingBusinessBase(Of TaxManagerDetailReportPlatform).GetObject("Tax Manager Detail", defaultTemplate)
    End Function

#End Region

#Region " Object Constructors "

    Public Sub New()
      ' The starting value is non-empty, so the Required rule on TaxCodeId is met before the user
      ' picks codes.
      LoadProperty(_TaxCodeIdProperty, "-2")
      LoadProperty(_ShowTransactionsProperty, False)
      ' Defaults to the general ledger's cash accounting setting. The user can override it per
      ' run.
      LoadProperty(_UseCashAccountingProperty, DefaultManager.GetManager().GL.UseCashAccounting)
      ' The default period is the lowest TaxPeriodId that is not closed and is flagged as a tax
      ' period.
      LoadProperty(_TaxPeriodProperty, ScalarCommand.Execute(Of Integer)(String.Format _
             ("SELECT MIN({0}) FROM {1} WHERE {2}=0 AND ({3}=1)",
             "TaxPeriodId", "[ba].[TaxPeriod]", _
             "IsClosed", "Tax")))
    End Sub

#End Region

#Region " Report Execute "

    Public Overrides Function GetReportData() As DataSet
      Using conn As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(conn.Connection, "[rpt].[TaxManager]")
          cmd.Parameters.AddWithValue("@TaxPeriodId", TaxPeriod)
          cmd.Parameters.AddWithValue("@UseCashAccounting", UseCashAccounting)
          cmd.Parameters.AddTableParameter("@TaxCodeId", TaxCodeId)
          ' The result tables are named in the order the procedure returns them: Company, then
          ' TaxList.
          Return LoadDataSet(cmd, "Company", "TaxList")
        End Using
      End Using
    End Function

#End Region
  End Class

#End Region

#Region " Tax Manager Statement "

  ''' <summary>
  ''' The full Tax Statement Report
  ''' <para>A statement that summarises you Tax Position for EACH Tax configured on the Platform DB.
  ''' includes G1 > G12 source data, and corresposnding TaxCodeAmounts e.g. for GST, FBT, PAYG</para>
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()>
  Public Class ActivityStatementReportPlatform
    Inherits ReportingBusinessBase(Of ActivityStatementReportPlatform)

    Private Shared ReadOnly _PeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Period)
    <Required()> _
    <ReportParameter("Calvefen.Vision.WinUI.Controls.TaxPeriodLookUpEdit",
                     ParameterControlCategory.Filtering, 2,
                     "DECLARE @Output NVARCHAR(255) SELECT TOP 1 @Output = [Description] FROM [ba].[TaxPeriod] WHERE [TaxPeriodId] = {0};SELECT @Output")> _
    Public Property Period() As Integer
      Get
        Return GetProperty(_PeriodProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(_PeriodProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Only one value arrives through SourceList, and it must be integer text. Convert.ToInt32
    ''' throws on non-numeric text and gives 0 for Nothing.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
      Set(value As String)
        'We only have 1 item this can be sent thru SourceList, pass this onto
        'the real property
        Period = Convert.ToInt32(value)
      End Set
    End Property

    Public Overrides Function GetReportData() As DataSet
      'Create connection to Platform DB
      Using Platformconnection As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = Platformconnection.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[rpt].[ActivityStatement]"
          'we only have 1 Param for this new style Proc which is the TaxPeriodId
          cmd.Parameters.AddWithValue("@TaxPeriodId", Period)

          ' Three result sets are expected, named in order: Company, TaxBoxes, TaxPeriod.
          Return LoadDataSet(cmd, "Company", "TaxBoxes", "TaxPeriod")
        End Using
      End Using
    End Function

    Public Overloads Shared Function GetReport(ByVal defaultTemplate As String) As ActivityStatementReportPlatform
      Return ReportingBusinessBase(Of ActivityStatementReportPlatform).GetObject("Tax Manager Statement", defaultTemplate)
    End Function

    Public Sub New()
      Dim taxPeriods = TaxPeriodLookupInfoList.GetList
      'Get the default period (ie last closed period)
      Dim defaultPeriod = taxPeriods.OrderBy(Function(t) t.StartDate).LastOrDefault(Function(t) t.TaxPeriod AndAlso t.Closed)
      LoadProperty(_PeriodProperty, If(defaultPeriod IsNot Nothing, defaultPeriod.Id, 0))
      ' Rules are checked at once so the UI shows the state of the default period.
      CheckRules()
    End Sub

  End Class

#End Region

  ''' <summary>
  ''' This class is a report definition class only i.e. it holds the parameters that fully define
  ''' the specific report i.e. represent the report parameters of this report only
  ''' </summary>
  <Serializable()>
  Public Class TaxReportPlatform
    Inherits ReportingBusinessBase(Of TaxReportPlatform)
    Implements IDateRange

    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
      Get
        Return GetProperty(_PeriodChoiceProperty)
      End Get
      Set(ByVal Value As FinancialPeriodAndDateChoice)
        SetProperty(_PeriodChoiceProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Public Property StartDate() As Date Implements IDateRange.StartDate
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(ByVal Value As Date)
        SetProperty(_StartDateProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
    Public Property EndDate() As Date Implements IDateRange.EndDate
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal Value As Date)
        SetProperty(_EndDateProperty, Value)
      End Set
    End Property


    Private Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeId, "Tax Code")
    <Required()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TaxCodeCheckedComboBoxEdit",
                     ParameterControlCategory.Filtering, 3,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[TaxCode] WHERE [TaxCodeId] IN ({0});SELECT @Output")> _
    Public Property TaxCodeId() As String
      Get
        Return GetProperty(_TaxCodeIdProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_TaxCodeIdProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _ShowTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactions)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit",
                      ParameterControlCategory.Filtering, 4)>
    Public Property ShowTransactions() As Boolean
      Get
        Return GetProperty(_ShowTransactionsProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_ShowTransactionsProperty, Value)
      End Set
    End Property


    ''' <summary>
    ''' StartDate and EndDate are only writable by the user when PeriodChoice is Custom. For other
    ''' choices they follow the chosen period.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      'Even for objects that have an IsSerialized = True property
      'only affected the Items in the List(Of TransactionReportPlatject)
      'We need to setPropertys on this object in Singular when the
      'User changes ReportLaoyouts that want different parameters.
      'So we need to make sure we jump out 1st & return True
      If IsSerialized Then Return True

      ' Only the two date properties are restricted. Every other property falls through to the
      ' base check.
      If propertyName.Equals(_StartDateProperty.Name) OrElse propertyName.Equals(_EndDateProperty.Name) Then
        If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
          Return False
        End If
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules
        ' UpdatePeriodChoice is the callback that moves PeriodChoice when the entered dates no
        ' longer match a preset period.
        CommonRules.AddFinancialDateRangeRules(Of TaxReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
      End With
    End Sub

    'This is teh specific rule which updates the PeriodChoice enum value
    'when the user enters a date thats not equal to the current, last, this
    'year or last year start or end date
    Private Shared Function UpdatePeriodChoice(ByVal target As TaxReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' BypassPropertyChecks is required because the rule may write StartDate or EndDate while
      ' PeriodChoice is not Custom. CanWriteProperty would refuse those writes.
      Using (target.BypassPropertyChecks)
        Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
      End Using
    End Function

    Public Overloads Shared Function GetReport(ByVal defaultTemplate As String) As TaxReportPlatform
      Return ReportingBusinessBase(Of TaxReportPlatform).GetObject("Tax History", defaultTemplate)
    End Function

    Public Sub New()
      LoadProperty(_TaxCodeIdProperty, "-2")
      LoadProperty(_ShowTransactionsProperty, False)
      ' PeriodChoice must be loaded before the rule checks below. The period-choice rules run on
      ' their own first, then the full set.
      LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
      DataPortal_Create()
      ValidationRules.CheckRules(_PeriodChoiceProperty)
      ValidationRules.CheckRules()

    End Sub

    Public Overrides Function GetReportData() As DataSet
      'Create connection to Platform DB
      Using Platformconnection As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(Platformconnection.Connection, "[rpt].[Tax]")
          'Get a SqlCommand suitably setup to run the stored proc

          'Add the Params to the SQL Command
          cmd.Parameters.AddWithValue("@StartDate", StartDate)
          cmd.Parameters.AddWithValue("@EndDate", EndDate)
          ' Only the date range and tax codes reach the procedure.
          cmd.Parameters.AddTableParameter("@TaxCodeId", TaxCodeId)
          Return LoadDataSet(cmd, "Company", "TaxList")
        End Using
      End Using
    End Function

  End Class

End Namespace
