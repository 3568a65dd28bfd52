Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.GeneralLedger

    ''' <summary>
    ''' Transaction Batch Listing Report business object
    ''' </summary>
    <Serializable()> _
    Public Class TransactionBatchListingReportPlatform
        Inherits ReportingBusinessBase(Of TransactionBatchListingReportPlatform)
        Implements IFinancialPeriodRange

#Region " Properties "

        ''' <summary>
        ''' Property information object for "FilterBy"
        ''' </summary>
        Private Shared ReadOnly _FilterByProperty As PropertyInfo(Of TransactionBatchListingFilterBy) = RegisterProperty(Of TransactionBatchListingFilterBy)(Function(c) c.FilterBy)

        ''' <summary>
        ''' Get or set the property "FilterBy"
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(TransactionBatchListingFilterBy), 0)>
        Public Property FilterBy() As TransactionBatchListingFilterBy
            Get
                Return GetProperty(_FilterByProperty)
            End Get
            Set(value As TransactionBatchListingFilterBy)
                SetProperty(_FilterByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "PeriodChoice"
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

        ''' <summary>
        ''' Get or set the property "PeriodChoice"
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.FinancialPeriodAndDateLookUpEdit", ParameterControlCategory.Filtering, GetType(TransactionBatchListingReportPlatform.TransactionBatchListingFilterBy), 0)>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice _
            Implements IFinancialPeriodRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                ' CanWriteProperty allows writes here only while FilterBy is DateRange.
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "StartPeriod"
        ''' </summary>
        Private Shared ReadOnly _StartPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartPeriod)

        ''' <summary>
        ''' Get or set the property "StartPeriod"
        ''' </summary>
        Public Property StartPeriod() As Integer _
            Implements IFinancialPeriodRange.StartPeriod
            Get
                Return GetProperty(_StartPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                ' Direct writes are refused unless PeriodChoice is Custom and FilterBy is
                ' DateRange.
                SetProperty(_StartPeriodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "EndPeriod"
        ''' </summary>
        Private Shared ReadOnly _EndPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EndPeriod)

        ''' <summary>
        ''' Get or set the property "EndPeriod"
        ''' </summary>
        Public Property EndPeriod() As Integer _
            Implements IFinancialPeriodRange.EndPeriod
            Get
                Return GetProperty(_EndPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                ' Direct writes are refused unless PeriodChoice is Custom and FilterBy is
                ' DateRange.
                SetProperty(_EndPeriodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "BatchNoFrom"
        ''' </summary>
        Private Shared ReadOnly _BatchNoFromProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BatchNoFrom)

        ''' <summary>
        ''' Get or set the property "BatchNoFrom"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.SpinEdit", ParameterControlCategory.Filtering, 4)>
        Public Property BatchNoFrom() As Integer
            Get
                Return GetProperty(_BatchNoFromProperty)
            End Get
            Set(value As Integer)
                ' CanWriteProperty allows writes here only while FilterBy is BatchNumber.
                SetProperty(_BatchNoFromProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "BatchNoTo"
        ''' </summary>
        Private Shared ReadOnly _BatchNoToProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BatchNoTo)

        ''' <summary>
        ''' Get or set the property "BatchNoTo"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.SpinEdit", ParameterControlCategory.Filtering, 5)>
        Public Property BatchNoTo() As Integer
            Get
                Return GetProperty(_BatchNoToProperty)
            End Get
            Set(value As Integer)
                ' CanWriteProperty allows writes here only while FilterBy is BatchNumber.
                SetProperty(_BatchNoToProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "ShowInventory"
        ''' </summary>
        Private Shared ReadOnly _ShowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowInventory)

        ''' <summary>
        ''' Get or set the property "ShowInventory"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Options, 0)>
        Public Property ShowInventory() As Boolean
            Get
                Return GetProperty(_ShowInventoryProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowInventoryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "ShowCustomers"
        ''' </summary>
        Private Shared ReadOnly _ShowCustomersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowCustomers)

        ''' <summary>
        ''' Get or set the property "ShowCustomers"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Options, 1)>
        Public Property ShowCustomers() As Boolean
            Get
                Return GetProperty(_ShowCustomersProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowCustomersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "ShowSuppliers"
        ''' </summary>
        Private Shared ReadOnly _ShowSuppliersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowSuppliers)

        ''' <summary>
        ''' Get or set the property "ShowSuppliers"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Options, 2)>
        Public Property ShowSuppliers() As Boolean
            Get
                Return GetProperty(_ShowSuppliersProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowSuppliersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "ShowDeliveries"
        ''' </summary>
        Private Shared ReadOnly _ShowDeliveriesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowDeliveries)

        ''' <summary>
        ''' Get or set the property "ShowDeliveries"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Options, 3)>
        Public Property ShowDeliveries() As Boolean
            Get
                Return GetProperty(_ShowDeliveriesProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowDeliveriesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "ShowJobs"
        ''' </summary>
        Private Shared ReadOnly _ShowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowJobs)

        ''' <summary>
        ''' Get or set the property "ShowJobs"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Options, 4)>
        Public Property ShowJobs() As Boolean
            Get
                Return GetProperty(_ShowJobsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowJobsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "ShowFixedAssets"
        ''' </summary>
        Private Shared ReadOnly _ShowFixedAssetsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowFixedAssets)

        ''' <summary>
        ''' Get or set the property "ShowFixedAssets"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Options, 5)>
        Public Property ShowFixedAssets() As Boolean
            Get
                Return GetProperty(_ShowFixedAssetsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowFixedAssetsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "ShowService"
        ''' </summary>
        Private Shared ReadOnly _ShowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowService)

        ''' <summary>
        ''' Get or set the property "ShowService"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Options, 6)>
        Public Property ShowService() As Boolean
            Get
                Return GetProperty(_ShowServiceProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowServiceProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Creates a instance of a Transaction Batch Listing Report
        ''' </summary>
        Public Sub New()
            ' Setup default period range
            LoadProperty(_FilterByProperty, TransactionBatchListingFilterBy.BatchNumber)
            ' FilterBy starts as BatchNumber, so the current-period choice cannot be edited until
            ' the user switches to Date Range.
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' Setup default batch range
            LoadProperty(_BatchNoFromProperty, UserDefaultManager.GetManager.CM.LastBatchNumberUsed)
            ' The default range is the single last batch used. If that was 250, the report covers
            ' batch 250 to 250.
            LoadProperty(_BatchNoToProperty, ReadProperty(_BatchNoFromProperty))

            LoadProperty(_ShowInventoryProperty, False)
            LoadProperty(_ShowCustomersProperty, False)
            LoadProperty(_ShowSuppliersProperty, False)
            LoadProperty(_ShowDeliveriesProperty, False)
            LoadProperty(_ShowJobsProperty, False)
            LoadProperty(_ShowFixedAssetsProperty, False)
            LoadProperty(_ShowServiceProperty, False)

            ' The period-choice rule runs on its own first, so it has acted on CurrentPeriod
            ' before the full pass below checks StartPeriod and EndPeriod with
            ' ValidFinancialPeriod.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()

        End Sub

        ''' <summary>
        ''' Gets the Transaction Batch Listing Report from the datasource.
        ''' </summary>
        ''' <returns>The Transaction Batch Listing Report object.</returns>
        Public Shared Function GetReport(defaultTemplate As String) As TransactionBatchListingReportPlatform
            Return GetObject("Transaction Batch History", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet

            Using mgr = Platform.Core.Data.ConnectionManager.GetCompanyManager _
                (ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[TransactionBatchListing]")

                    'Setup other filters / options
                    command.Parameters.AddWithValue("@StartPeriodId", StartPeriod)
                    command.Parameters.AddWithValue("@EndPeriodId", EndPeriod)
                    If FilterBy = TransactionBatchListingFilterBy.BatchNumber Then
                        command.Parameters.AddWithValue("@BatchNoFrom", BatchNoFrom)
                        command.Parameters.AddWithValue("@BatchNoTo", BatchNoTo)
                    Else
                        ' Outside BatchNumber mode the batch range is sent as 0 to 0, whatever the
                        ' properties still hold from an earlier switch.
                        command.Parameters.AddWithValue("@BatchNoFrom", 0)
                        command.Parameters.AddWithValue("@BatchNoTo", 0)
                    End If
                    command.Parameters.AddWithValue("@ShowInventory", ShowInventory)
                    command.Parameters.AddWithValue("@ShowCustomers", ShowCustomers)
                    command.Parameters.AddWithValue("@ShowSuppliers", ShowSuppliers)
                    command.Parameters.AddWithValue("@ShowDeliveries", ShowDeliveries)
                    command.Parameters.AddWithValue("@ShowJobs", ShowJobs)
                    command.Parameters.AddWithValue("@ShowFixedAssets", ShowFixedAssets)
                    command.Parameters.AddWithValue("@ShowService", ShowService)

                    ' Returning inside both Using blocks loads all ten tables before the command
                    ' and the connection manager are disposed.
                    Return LoadDataSet(command, "Company",
                                        "GLBatches",
                                        "GLTransactionsTable",
                                        "ICDeliveriesTable",
                                        "DRTransactionsTable",
                                        "CRTransactionsTable",
                                        "ICTransactionsTable",
                                        "JCTransactionsTable",
                                        "FATransactionsTable",
                                        "SVTransactionsTable")

                End Using
            End Using

        End Function

        ''' <summary>
        ''' While the object is serialized, every write is allowed so that all properties can be
        ''' restored whatever the mode. Otherwise writability follows the mode. Start and end
        ''' periods need Custom and DateRange, the batch range needs BatchNumber, and PeriodChoice
        ''' needs DateRange. LoadProperty is not subject to this check, which is how the constructor
        ''' and the rules set fields that are locked.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            'If we aren't being serialized
            If Not IsSerialized Then
                'If we are trying to change start or end period and we aren't using a custom period
                If (propertyName = _StartPeriodProperty.Name OrElse propertyName = _EndPeriodProperty.Name) AndAlso _
                   PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    ' Both period checks must pass, so a custom choice alone is not enough while
                    ' FilterBy is BatchNumber.
                    Return False
                End If
                'If we are trying to change start or end period and we aren't using period range
                If (propertyName = _StartPeriodProperty.Name OrElse propertyName = _EndPeriodProperty.Name) AndAlso _
                   FilterBy <> TransactionBatchListingFilterBy.DateRange Then
                    Return False
                End If
                'If we are trying to change batch from or to and we aren't using batch range
                If (propertyName = _BatchNoFromProperty.Name OrElse propertyName = _BatchNoToProperty.Name) AndAlso _
                   FilterBy <> TransactionBatchListingFilterBy.BatchNumber Then
                    Return False
                End If
                'If we are trying to change period choice and we aren't using period range
                If propertyName = _PeriodChoiceProperty.Name AndAlso _
                   FilterBy <> TransactionBatchListingFilterBy.DateRange Then
                    Return False
                End If
            End If

            ' Every remaining case falls through to the base check, so the mode checks above can
            ' only narrow access.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' This method is used to add business rules to the object.
        ''' It is automatically called by the CheckRules method.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules

                ' Ensure start period is valid
                .AddRule(Of IFinancialPeriodRange)(AddressOf Platform.Validation.CommonRules.ValidFinancialPeriod, _StartPeriodProperty)
                ' Ensure end period is valid
                .AddRule(Of IFinancialPeriodRange)(AddressOf Platform.Validation.CommonRules.ValidFinancialPeriod, _EndPeriodProperty)
                ' Period choice choice changed
                .AddRule(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
                ' Ensure batch numbers are in valid range
                .AddRule(AddressOf ValidBatchNumberRange, _BatchNoFromProperty)
                ' ValidBatchNumberRange is registered on BatchNoFrom only. This dependency reruns
                ' it when BatchNoTo changes, so the range check sees the new upper bound.
                .AddDependentProperty(_BatchNoToProperty, _BatchNoFromProperty)
                'Filter by choice changed
                .AddRule(AddressOf UpdateFilterBy, _FilterByProperty)

            End With
        End Sub

        ''' <summary>
        ''' Updates the period choice now the user has changed it.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As TransactionBatchListingReportPlatform, _
                                                   ByVal e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                ' BypassPropertyChecks lets the shared rule write StartPeriod and EndPeriod.
                ' Without it, CanWriteProperty would refuse those writes whenever PeriodChoice is
                ' not Custom.
                Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' Ensures the batch numbers are in a valid range.
        ''' </summary>
        Private Shared Function ValidBatchNumberRange(ByVal target As TransactionBatchListingReportPlatform, _
                                                      ByVal e As RuleArgs) As Boolean
            ' Outside BatchNumber mode the batch range is never validated, since it is not sent to
            ' the procedure.
            If target.FilterBy = TransactionBatchListingFilterBy.BatchNumber Then
                ' A value below 1 is an error and leaves the object invalid.
                If target.BatchNoFrom < 1 AndAlso e.PropertyName = "BatchNoFrom" Then
                    e.Description = "'Batch Number From' cannot be less than 1"
                    Return False
                ElseIf target.BatchNoTo < 1 AndAlso e.PropertyName = "BatchNoTo" Then
                    e.Description = "'Batch Number To' cannot be less than 1"
                    Return False
                ElseIf target.BatchNoTo < target.BatchNoFrom AndAlso e.PropertyName = "BatchNoFrom" Then
                    e.Description = "'Batch Number To' cannot be less than 'Batch Number From'"
                    e.Severity = RuleSeverity.Warning
                    Return False
                ElseIf target.BatchNoTo < target.BatchNoFrom AndAlso e.PropertyName = "BatchNoTo" Then
                    e.Description = "'Batch Number To' cannot be less than 'Batch Number From'"
                    e.Severity = RuleSeverity.Warning
                    Return False
                End If
            End If
            Return True
        End Function

        Private Shared Function UpdateFilterBy(ByVal target As TransactionBatchListingReportPlatform, _
                                                      ByVal e As RuleArgs) As Boolean
            'If we are setting FilterBy, setup the batch constraint properties
            If target.FilterBy.Equals(TransactionBatchListingFilterBy.BatchNumber) Then
                ' Switching to BatchNumber resets the range to the last batch used and discards
                ' values entered earlier. LoadProperty sets them without running rules or write
                ' checks partway through.
                target.LoadProperty(_BatchNoFromProperty, UserDefaultManager.GetManager.CM.LastBatchNumberUsed)
                target.LoadProperty(_BatchNoToProperty, target.BatchNoFrom)
                ' LoadProperty ran no rules, so BatchNoFrom is rechecked here against the new
                ' values.
                target.CheckRules(_BatchNoFromProperty)
            End If

            ' This rule always succeeds and exists only for its side effect. Switching to
            ' DateRange leaves the batch values untouched.
            Return True
        End Function

        ''' <summary>
        ''' Transaction Listing Report Filter
        ''' </summary>
        Public Enum TransactionBatchListingFilterBy As Integer
            ''' <summary>
            ''' DateRange is 0, the type's default, but the constructor starts every report on
            ''' BatchNumber.
            ''' </summary>
            <Description("Date Range")> DateRange = 0
            <Description("Batch Number From and To")> BatchNumber = 1
        End Enum

    End Class

End Namespace
