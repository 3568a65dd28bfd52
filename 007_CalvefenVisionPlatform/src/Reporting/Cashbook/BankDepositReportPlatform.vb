' Defines the parameters and data loading for the bank deposit slip report. The constructor seeds
' defaults (no account, the database server's current date, an initial line-id string) and runs
' validation. The attributed properties are then edited, and SourceList can overwrite the line
' ids. GetReportData passes account, date and line ids to [rpt].[BankDepositList] and loads three
' named tables, while GetParameters adds the posted date and a preview flag for the report.
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Cashbook
    <Serializable()>
    Public Class BankDepositReportPlatform
        Inherits ReportingBusinessBase(Of BankDepositReportPlatform)

        Private Shared ReadOnly _BankAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankAccount)
        ''' <summary>
        ''' Required makes an account of 0 a broken rule. The trailing query reads the AccountCode
        ''' for the AccountId values placed at {0}.
        ''' </summary>
        <Platform.Validation.Required(), ReportParameter("Calvefen.Vision.WinUI.Controls.BankAccountLookUpEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = [AccountCode] FROM [gl].[AccountExpanded] WHERE [AccountId] IN ({0}); SELECT @Output")>
        Public Property BankAccount() As Integer
            Get
                Return GetProperty(_BankAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_BankAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankDepositIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankDepositId)
        Public Property BankDepositId() As Integer
            Get
                Return GetProperty(_BankDepositIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_BankDepositIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankDepositLineIdsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankDepositLineIds)
        Public Property BankDepositLineIds() As String
            Get
                Return GetProperty(_BankDepositLineIdsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankDepositLineIdsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writes the same field as BankDepositLineIds, so setting SourceList replaces whatever
        ''' line ids were set there.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                SetProperty(_BankDepositLineIdsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DepositDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.DepositDate)
        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 2, "")>
        Public Property DepositDate() As Date?
            Get
                Return GetProperty(_DepositDateProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_DepositDateProperty, value)
            End Set
        End Property

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' While IsSerialized is True, every property is writable regardless of the base
            ' class's rules; otherwise the base class decides.
            If Me.IsSerialized Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function


        Public Shared Function GetReport(ByVal defaultTemplate As String) As BankDepositReportPlatform
            Return GetObject("Bank Deposit Slip", defaultTemplate)
        End Function

        Public Sub New()
            LoadProperty(_BankAccountProperty, 0)
            ' LoadProperty sets values without running rules, which is why CheckRules is called at
            ' the end. With BankAccount at 0, the Required rule starts out broken.
            LoadProperty(_BankDepositLineIdsProperty, "-2")
            ' The date comes from the database server's clock and is cut to a date by
            ' convert(date, ...), not taken from the client machine.
            LoadProperty(_DepositDateProperty, New Date?(Core.Data.ScalarCommand.Execute(Of Date)("SELECT convert(date, GETDATE())")))
            ValidationRules.CheckRules()
        End Sub

        Public Overrides Function GetReportData() As System.Data.DataSet
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = Core.Data.ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[BankDepositList]")
                    command.Parameters.AddWithValue("@BankId", Me.BankAccount)
                    command.Parameters.AddWithValue("@PostedDate", Me.DepositDate)
                    ' The line id string is passed as a table-valued parameter through the
                    ' AddTableParameter extension.
                    command.Parameters.AddTableParameter("@BankDepositLineId", Me.BankDepositLineIds)
                    Return LoadDataSet(command, New String() {"Company", "BankDeposit", "BankAccount"})
                End Using
            End Using
        End Function

        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)
            Dim items = MyBase.GetParameters
            items.Add("PostedDate", Me.DepositDate)
            ' PreviewOnly is True exactly when no account is chosen. Because the constructor loads
            ' 0, a new report gives PreviewOnly = True until BankAccount is set to a nonzero id.
            items.Add("PreviewOnly", (Me.BankAccount = 0))
            Return items
        End Function

    End Class
End Namespace
