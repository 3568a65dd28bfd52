' Produces a profit and loss report for the selected stores over one financial period, chosen
' through a period choice. The business rules tie the fields together: changing PeriodChoice
' resets StartPeriod, and checking StartPeriod copies it into EndPeriod. While PeriodChoice is not
' Custom, CanWriteProperty blocks direct writes to StartPeriod. An empty store list breaks a rule.
' GetReportData sends the start period and the store list to [rpt].[BribeRixProfitAndLoss].
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.RENBEVIK

  <Serializable()>
  Public Class ProfitAndLossReportPlatformBribeRix
    Inherits ReportingBusinessBase(Of ProfitAndLossReportPlatformBribeRix)
    Implements IFinancialPeriodRange

    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IFinancialPeriodRange.PeriodChoice
      Get
        Return GetProperty(_PeriodChoiceProperty)
      End Get
      Set(ByVal value As FinancialPeriodAndDateChoice)
        SetProperty(_PeriodChoiceProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _StartPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartPeriod)
    Public Property StartPeriod As Integer Implements IFinancialPeriodRange.StartPeriod
      Get
        Return GetProperty(_StartPeriodProperty)
      End Get
      Set(ByVal value As Integer)
        ' ThrowException makes a write refused by CanWriteProperty raise an error instead of being
        ' silently dropped, so setting StartPeriod directly while PeriodChoice is not Custom
        ' throws.
        SetProperty(_StartPeriodProperty, value, Csla.Security.NoAccessBehavior.ThrowException)
      End Set
    End Property

    Private Shared ReadOnly _EndPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EndPeriod)
    Public Property EndPeriod As Integer Implements IFinancialPeriodRange.EndPeriod
      Get
        Return GetProperty(_EndPeriodProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_EndPeriodProperty, value, Csla.Security.NoAccessBehavior.ThrowException)
      End Set
    End Property

    ''' <summary>
    ''' Seeds PeriodChoice with CurrentPeriod and Store with "-2", which is not blank, so
    ''' IsStoreSelected passes from the start.
    ''' </summary>
    Public Sub New()
      LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
      LoadProperty(_StoreProperty, "-2")

      ' LoadProperty runs no rules, so the PeriodChoice rules are checked explicitly first; that
      ' derives StartPeriod and, through it, EndPeriod before the full check validates everything.
      ValidationRules.CheckRules(_PeriodChoiceProperty)
      ValidationRules.CheckRules()
    End Sub

    Public Shared Function GetReport(defaultTemplate As String) As ProfitAndLossReportPlatformBribeRix
      Return GetObject("Profit & Loss McDonald's", defaultTemplate)
    End Function

    Private Shared ReadOnly _StoreProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Store)
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StoreCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(MAX) SELECT @Output = COALESCE(@Output + ',', '') + [StoreNumber] FROM [renbevik].[StoreMap] WHERE [StoreMapId] IN ({0});SELECT @Output")>
    Public Property Store() As String
      Get
        Return GetProperty(_StoreProperty)
      End Get
      Set(value As String)
        SetProperty(_StoreProperty, value)
      End Set
    End Property

    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[BribeRixProfitAndLoss]")
          cm.Parameters.AddWithValue("@PeriodId", StartPeriod)
          cm.Parameters.AddTableParameter("@Stores", Store)
          Return LoadDataSet(cm, "Company", "ProfitAndLoss")
        End Using
      End Using
    End Function

    ''' <summary>
    ''' Returns the base implementation's parameters unchanged.
    ''' </summary>
    Public Overrides Function GetParameters() As Dictionary(Of String, Object)

      Dim parameters = New Dictionary(Of String, Object)

      Return MyBase.GetParameters
    End Function

    ''' <summary>
    ''' While IsSerialized reports true, every property is writable, so the Custom-only check below
    ''' and the base check are both skipped.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      If IsSerialized Then
        Return True
      End If

      ' StartPeriod is derived from the period choice unless the choice is Custom, so a user can
      ' type a start period only in that mode.
      If propertyName = _StartPeriodProperty.Name AndAlso
          PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
        Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)

    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules
        ' The period checks target IFinancialPeriodRange, and both are attached to StartPeriod so
        ' they run whenever the start period changes.
        .AddRule(Of IFinancialPeriodRange)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidFinancialPeriod, _StartPeriodProperty)
        .AddRule(Of IFinancialPeriodRange)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidFinancialPeriodRange, _StartPeriodProperty)
        .AddRule(Of ProfitAndLossReportPlatformBribeRix)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)

        .AddRule(Of ProfitAndLossReportPlatformBribeRix)(AddressOf UpdateEndPeriod, _StartPeriodProperty)
        .AddRule(Of ProfitAndLossReportPlatformBribeRix)(AddressOf IsStoreSelected, _StoreProperty)

        ' Checking EndPeriod's rules also rechecks StartPeriod's, so the period validations see
        ' the updated range.
        .AddDependentProperty(_EndPeriodProperty, _StartPeriodProperty)
      End With

    End Sub

    Private Shared Function UpdatePeriodChoice(target As ProfitAndLossReportPlatformBribeRix,
                                               e As RuleArgs) As Boolean

      ' BypassPropertyChecks lets the shared change rule write StartPeriod even though
      ' CanWriteProperty would refuse it, and throw, for a non-Custom choice.
      Using target.BypassPropertyChecks
        Dim result = Calvefen.Vision.Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
        ' Writes made under the bypass trigger no rules, so StartPeriod's rules, including
        ' UpdateEndPeriod, are run here by hand.
        target.ValidationRules.CheckRules(_StartPeriodProperty)
        Return result
      End Using

    End Function

    Private Shared Function UpdateEndPeriod(target As ProfitAndLossReportPlatformBribeRix,
                                           e As RuleArgs) As Boolean


      ' Goes through the normal setter; EndPeriod is never blocked by CanWriteProperty, so this
      ' write is always allowed.
      target.EndPeriod = target.StartPeriod
      Return True

    End Function

    Private Shared Function IsStoreSelected(target As ProfitAndLossReportPlatformBribeRix,
                                           e As RuleArgs) As Boolean

      ' Null, empty or whitespace-only Store returns False, leaving a broken rule that marks the
      ' report object invalid.
      If String.IsNullOrWhiteSpace(target.Store) Then
        Return False
      End If

      Return True

    End Function

  End Class

End Namespace
