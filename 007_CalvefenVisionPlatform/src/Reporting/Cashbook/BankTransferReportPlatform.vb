' Defines the parameters and data loading for the bank transfers report, in the same shape as the
' bank deposit report plus a sort order. The constructor loads defaults (no account, the server's
' current date, an initial line-id string, Payee sort) and runs validation. Properties are edited
' through their ReportParameter attributes or through SourceList. GetReportData passes account,
' date and line ids to [rpt].[BankTransferList], and GetParameters adds the date and a preview
' flag.
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Cashbook
    <Serializable()>
    Public Class BankTransferReportPlatform
        Inherits ReportingBusinessBase(Of BankTransferReportPlatform)

        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of BankTransferReportSortOrder) = RegisterProperty(Of BankTransferReportSortOrder)(Function(c) c.SortBy)
        ''' <summary>
        ''' The enumeration lookup is bound to BankTransferReportSortOrder and placed first in the
        ''' Sorting category. GetReportData does not send this value to the stored procedure.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(BankTransferReportSortOrder), 0, "")>
        Public Property SortBy() As BankTransferReportSortOrder
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As BankTransferReportSortOrder)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankAccount)
        ''' <summary>
        ''' Required treats an account of 0 as broken. The query fetches AccountCode for the
        ''' AccountId values placed at {0}.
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

        ''' <summary>
        ''' Registered for BankTransferId; no code in this class reads the value.
        ''' </summary>
        Private Shared ReadOnly _BankTransfertIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankTransferId)
        Public Property BankTransferId() As Integer
            Get
                Return GetProperty(_BankTransfertIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_BankTransfertIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankTransferLineIdsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankTransferLineIds)
        Public Property BankTransferLineIds() As String
            Get
                Return GetProperty(_BankTransferLineIdsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankTransferLineIdsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writes the same field as BankTransferLineIds, so a source list handed in replaces the
        ''' line ids the report filters on.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                SetProperty(_BankTransferLineIdsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransferDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransferDate)
        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 2, "")>
        Public Property TransferDate() As Date
            Get
                Return GetProperty(_TransferDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransferDateProperty, value)
            End Set
        End Property

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' While IsSerialized is True, every property is writable; otherwise the base class
            ' decides.
            If Me.IsSerialized Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        Public Shared Function GetReport(ByVal defaultTemplate As String) As BankTransferReportPlatform
            Return GetObject("Bank Transfers", defaultTemplate)
        End Function

        Public Sub New()
            LoadProperty(_BankAccountProperty, 0)
            LoadProperty(_BankTransferLineIdsProperty, "-2")
            ' LoadProperty skips rule checks, hence the CheckRules call below. The date is the
            ' database server's current day, with the time removed by convert(date, ...).
            LoadProperty(_TransferDateProperty, Core.Data.ScalarCommand.Execute(Of Date)("SELECT convert(date, GETDATE())"))
            LoadProperty(_SortByProperty, BankTransferReportSortOrder.Payee)
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' The values 0 to 2 are fixed explicitly. Payee (0) is also the constructor's default.
        ''' </summary>
        Public Enum BankTransferReportSortOrder
            Payee = 0
            BranchNumber = 1
            Reference = 2
        End Enum

        Public Overrides Function GetReportData() As System.Data.DataSet
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = Core.Data.ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[BankTransferList]")
                    command.Parameters.AddWithValue("@BankId", Me.BankAccount)
                    command.Parameters.AddWithValue("@PostedDate", Me.TransferDate)
                    ' The line id string is passed as a table parameter through the
                    ' AddTableParameter extension.
                    command.Parameters.AddTableParameter("@BankTransferLineId", Me.BankTransferLineIds)
                    Return LoadDataSet(command, New String() {"Company", "BankTransfer", "BankAccount"})
                End Using
            End Using
        End Function

        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)
            Dim items = MyBase.GetParameters
            items.Add("PostedDate", Me.TransferDate)
            ' True only while no bank account is chosen. The constructor loads 0, so a new report
            ' returns PreviewOnly = True until BankAccount is set to a nonzero id.
            items.Add("PreviewOnly", (Me.BankAccount = 0))
            Return items
        End Function

    End Class
End Namespace
