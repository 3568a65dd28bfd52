' Produces the data for the cashbook payments report of one transaction. GetReport obtains the
' instance through the base class's GetObject under "Cashbook Payments". Callers set TransactionId
' through ITransactionReporting, and GetReportData sends it as @CashbookLineId to
' [rpt].[CashbookPayments]. Six named tables are loaded, covering company, payments, and customer,
' supplier, account and job details.
Imports Csla

Namespace Reporting.Cashbook
    <Serializable()>
    Public Class CashbookPaymentReportPlatform
        Inherits ReportingBusinessBase(Of CashbookPaymentReportPlatform)
        Implements ITransactionReporting

#Region "Properties"

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return Me.GetProperty(_TransactionIdProperty)
            End Get
            Set(value As Integer)
                Me.SetProperty(_TransactionIdProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Core.Enumerations.TransactionType) = RegisterProperty(Of Core.Enumerations.TransactionType)(Function(d) d.TransactionType)
        ''' <summary>
        ''' Exists only for ITransactionReporting; GetReportData ignores it.
        ''' </summary>
        Public Property TransactionType() As Core.Enumerations.TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return Me.GetProperty(_TransactionTypeProperty)
            End Get
            Set(value As Core.Enumerations.TransactionType)
                Me.SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Private, so outside code cannot use New and obtains instances through GetReport.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region "Factory Methods"

        Public Shared Function GetReport(ByVal defaultTemplate As String) As CashbookPaymentReportPlatform
            Return GetObject("Cashbook Payments", defaultTemplate)
        End Function

#End Region

#Region "Data Handling"


        Public Overrides Function GetReportData() As System.Data.DataSet
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = Core.Data.ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[CashbookPayments]")
                    command.Parameters.AddWithValue("@CashbookLineId", Me.TransactionId)
                    Return LoadDataSet(command, New String() {"Company", "CashbookPayments", "CustomerExpanded", "SupplierExpanded", "AccountExpanded", "JobExpanded"})
                End Using
            End Using

        End Function

#End Region

    End Class

End Namespace
