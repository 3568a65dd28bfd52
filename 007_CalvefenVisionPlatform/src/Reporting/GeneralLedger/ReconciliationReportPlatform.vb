' Holds six ledger flags for the general ledger reconciliation report, shows them as check-box
' filter parameters, and passes them to a stored procedure that builds the report data set. The
' constructor turns every flag on and then validates, so a new report starts in a valid state. A
' single rule is attached to IncludeDebtors, and the other five flags are registered as its
' dependents, so turning all six off breaks that rule. GetParameters adds the current batch
' number, read from the system settings table, to the base parameters.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.GeneralLedger

    ''' <summary>
    ''' General Ledger Reconciliation Report business object
    ''' </summary>
    <Serializable()> _
    Public Class ReconciliationReportPlatform
        Inherits ReportingBusinessBase(Of ReconciliationReportPlatform)

#Region " Properties "

        ''' <summary>
        ''' Property informatin object for "IncludeDebtors"
        ''' </summary>
        Private Shared ReadOnly _IncludeDebtorsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeDebtors)

        ''' <summary>
        ''' Get or set the property "IncludeDebtors"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)>
        Public Property IncludeDebtors() As Boolean
            Get
                Return GetProperty(_IncludeDebtorsProperty)
            End Get
            Set(value As Boolean)
                ' Setting IncludeDebtors runs CheckLedgerChoices directly, because the rule is
                ' attached to this property.
                SetProperty(_IncludeDebtorsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property informatin object for "IncludeCreditors"
        ''' </summary>
        Private Shared ReadOnly _IncludeCreditorsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeCreditors)

        ''' <summary>
        ''' Get or set the property "IncludeCreditors"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 1)>
        Public Property IncludeCreditors() As Boolean
            Get
                Return GetProperty(_IncludeCreditorsProperty)
            End Get
            Set(value As Boolean)
                ' Because IncludeCreditors is registered as a dependent of IncludeDebtors, setting
                ' it re-runs the ledger rule on IncludeDebtors. The error therefore appears or
                ' clears on that property, not on this one. The same holds for the other four
                ' flags.
                SetProperty(_IncludeCreditorsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property informatin object for "IncludeInventory"
        ''' </summary>
        Private Shared ReadOnly _IncludeInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInventory)

        ''' <summary>
        ''' Get or set the property "IncludeInventory"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 2)>
        Public Property IncludeInventory() As Boolean
            Get
                Return GetProperty(_IncludeInventoryProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInventoryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property informatin object for "IncludeJobs"
        ''' </summary>
        Private Shared ReadOnly _IncludeJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeJobs)

        ''' <summary>
        ''' Get or set the property "IncludeJobs"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 3)>
        Public Property IncludeJobs() As Boolean
            Get
                Return GetProperty(_IncludeJobsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeJobsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Property information object for "IncludeFixedAssets".
        ''' </summary>
        Private Shared ReadOnly _IncludeFixedAssetsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeFixedAssets)

        ''' <summary>
        ''' Gets or sets the include fixed assets flag
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 4)>
        Public Property IncludeFixedAssets() As Boolean
            Get
                Return GetProperty(_IncludeFixedAssetsProperty)
            End Get

            Set
                SetProperty(_IncludeFixedAssetsProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Property informatin object for "IncludeService"
        ''' </summary>
        Private Shared ReadOnly _IncludeServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeService)

        ''' <summary>
        ''' Get or set the property "IncludeService"
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 5)>
        Public Property IncludeService() As Boolean
            Get
                Return GetProperty(_IncludeServiceProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeServiceProperty, value)
            End Set
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Gets the General Ledger Reconciliation Report from the datasource
        ''' </summary>
        ''' <returns>The General Ledger Reconciliation Report</returns>
        Public Shared Function GetReport(defaultTemplate As String) As ReconciliationReportPlatform
            ' The fixed report name "Ledger Reconciliation" and the caller's template are handed
            ' to the base GetObject, which creates and returns the instance.
            Return GetObject("Ledger Reconciliation", defaultTemplate)
        End Function

#End Region

        ''' <summary>
        ''' Creates a instance of a General Ledger Reconciliation Report
        ''' </summary>
        Public Sub New()
            ' Set safe defaults
            LoadProperty(_IncludeDebtorsProperty, True)
            ' LoadProperty sets the value without running rules or raising change notifications,
            ' so these calls don't trigger the ledger rule one flag at a time.
            LoadProperty(_IncludeCreditorsProperty, True)
            LoadProperty(_IncludeInventoryProperty, True)
            LoadProperty(_IncludeJobsProperty, True)
            LoadProperty(_IncludeFixedAssetsProperty, True)
            LoadProperty(_IncludeServiceProperty, True)
            ' Rules run once here, after all six flags are true, so CheckLedgerChoices passes.
            ' Without this call, the broken-rule state would not reflect the defaults.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Opens a Platform company connection, runs [rpt].[ReconciliationReport] with the six
        ''' flags, and loads the results into tables named Company and Reconciliation. Keep those
        ''' names in step with what the procedure returns.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            ' The nested Using blocks dispose the command and the connection manager even if
            ' LoadDataSet throws.
            Using mgr = Platform.Core.Data.ConnectionManager.GetCompanyManager _
                (ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[ReconciliationReport]")
                    ' Each parameter name must match the procedure's parameter exactly.
                    ' AddWithValue takes the type from the Boolean value.
                    command.Parameters.AddWithValue("@IncludeDebtors", IncludeDebtors)
                    command.Parameters.AddWithValue("@IncludeCreditors", IncludeCreditors)
                    command.Parameters.AddWithValue("@IncludeInventory", IncludeInventory)
                    command.Parameters.AddWithValue("@IncludeJobs", IncludeJobs)
                    command.Parameters.AddWithValue("@IncludeFixedAssets", IncludeFixedAssets)
                    command.Parameters.AddWithValue("@IncludeService", IncludeService)
                    Return LoadDataSet(command, "Company", "Reconciliation")
                End Using
            End Using

        End Function

        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)
            ' The base parameters come first, so the report sees everything the base class
            ' supplies plus the batch number.
            Dim parameters = MyBase.GetParameters()
            ' GetCurrentBatchNo runs on every call, so each call reads the database.
            ' Dictionary.Add throws if the base already holds a "CurrentBatchNo" key.
            parameters.Add("CurrentBatchNo", GetCurrentBatchNo)

            Return parameters
        End Function


        Private Function GetCurrentBatchNo() As Integer

            Dim Params = New Dictionary(Of String, Object)
            ' The SQL text is built only from constant strings, so the empty Params dictionary is
            ' enough. It reads OptionValue where OptionKey is 'BATCH_NO'.
            Dim sqlStatement As String = String.Format("Select {0} FROM {1} WHERE ({2} = 'BATCH_NO') ", "OptionValue", "[cm].[SystemSettings]", "OptionKey")

            ' The scalar result is converted to Integer by the generic call.
            Return ScalarCommand.Execute(Of Integer)(sqlStatement, Params)

        End Function

        ''' <summary>
        ''' This method is used to add business rules to the object.
        ''' It is automatically called by the CheckRules method.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first, so inherited validation still applies alongside the
            ' ledger rule.
            MyBase.AddBusinessRules()

            With ValidationRules
                ' The ledger rule is registered on IncludeDebtors only, so its broken-rule message
                ' is always reported against that property.
                .AddRule(AddressOf CheckLedgerChoices, _IncludeDebtorsProperty)
                ' Each AddDependentProperty call makes a change to the first property re-check the
                ' rules of IncludeDebtors. Without these calls, clearing the last flag other than
                ' Debtors would leave the object showing as valid.
                .AddDependentProperty(_IncludeCreditorsProperty, _IncludeDebtorsProperty)
                .AddDependentProperty(_IncludeInventoryProperty, _IncludeDebtorsProperty)
                .AddDependentProperty(_IncludeJobsProperty, _IncludeDebtorsProperty)
                .AddDependentProperty(_IncludeFixedAssetsProperty, _IncludeDebtorsProperty)
                .AddDependentProperty(_IncludeServiceProperty, _IncludeDebtorsProperty)
            End With
        End Sub

        ''' <summary>
        ''' Ensures at least one ledger has been selected.
        ''' </summary>
        Private Shared Function CheckLedgerChoices(ByVal target As ReconciliationReportPlatform, ByVal e As RuleArgs) As Boolean

            ' BypassPropertyChecks lets the rule read the flags without the per-property
            ' authorization checks that the public getters apply.
            Using target.BypassPropertyChecks
                ' The rule fails only when all six flags are false. For example, Debtors,
                ' Creditors, Inventory, Jobs and FixedAssets all false with Service true gives
                ' True, and the rule passes.
                If Not target.IncludeDebtors AndAlso Not target.IncludeCreditors AndAlso Not target.IncludeInventory _
                    AndAlso Not target.IncludeJobs AndAlso Not target.IncludeFixedAssets AndAlso Not target.IncludeService Then
                    ' This description becomes the broken-rule text shown against IncludeDebtors.
                    e.Description = "At least one ledger must be selected."
                    Return False
                End If
            End Using
            ' Returning True clears any earlier broken state for this rule.
            Return True

        End Function

    End Class

End Namespace
