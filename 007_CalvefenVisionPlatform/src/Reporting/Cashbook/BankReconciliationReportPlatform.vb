' Produces the data for the bank reconciliation report of one transaction. GetReport obtains the
' instance through the base class's GetObject under the name "Bank Reconciliation". Callers set
' TransactionId and TransactionType through ITransactionReporting, and GetReportData sends only
' TransactionId to [rpt].[BankReconciliation], loading four named tables.
Imports Csla

Namespace Reporting.Cashbook
    <Serializable()>
    Public Class BankReconciliationReportPlatform
        Inherits ReportingBusinessBase(Of BankReconciliationReportPlatform)
        Implements ITransactionReporting

#Region "Properties"

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        ''' <summary>
        ''' Part of ITransactionReporting. This id is the only value GetReportData sends to the
        ''' stored procedure.
        ''' </summary>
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
        ''' Kept for ITransactionReporting; no code in this class reads it.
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
        ''' Private, so outside code cannot create the report with New and goes through GetReport
        ''' instead.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region "Factory Methods"

        Public Shared Function GetReport(ByVal defaultTemplate As String) As BankReconciliationReportPlatform
            Return GetObject("Bank Reconciliation", defaultTemplate)
        End Function

#End Region

#Region "Data Handling"


        ''' <summary>
        ''' Returning from inside the Using blocks still disposes the command first and then the
        ''' connection manager.
        ''' </summary>
        Public Overrides Function GetReportData() As System.Data.DataSet
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = Core.Data.ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[BankReconciliation]")
                    command.Parameters.AddWithValue("@TransactionId", Me.TransactionId)
                    Return LoadDataSet(command, New String() {"Company", "BankReconciliationLine", "Account", "AccountSummary"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
