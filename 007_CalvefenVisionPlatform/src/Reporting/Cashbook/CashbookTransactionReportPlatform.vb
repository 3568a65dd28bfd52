' Supplies the data for a report on one Cashbook entry, which is created through GetReport under
' the name "Cashbook Transactions" with a caller-supplied template. After the caller sets
' TransactionId, GetReportData runs the [rpt].[CashbookTransaction] procedure with it.
' TransactionType is kept for the shared transaction-reporting interface but is not used by the
' query. Properties are CSLA managed properties, read and written through the field manager.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Cashbook
''' <summary>
''' Report to display a single Cashbook entry.
''' </summary>
<Serializable()> _
Public Class CashbookTransactionReportPlatform
    Inherits ReportingBusinessBase(Of CashbookTransactionReportPlatform)
    Implements ITransactionReporting

#Region " Field Definitions "

    ''' <summary>
    ''' The lambda-based registration lets CSLA derive the property name from the expression rather
    ''' than from a literal string.
    ''' </summary>
    Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
    Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
        Get
            Return GetProperty(_TransactionIdProperty)
        End Get
        Set(value As Integer)
            SetProperty(_TransactionIdProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
    Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType 
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
        Set(value As TransactionType)
            SetProperty(_TransactionTypeProperty, value)
        End Set
    End Property

#End Region

#Region " Constructors & Factory "

    Private Sub New()
        ' Explicit call to force the use of the Factory method
    End Sub

    Public Shared Function GetReport(ByVal defaultTemplate As String) As CashbookTransactionReportPlatform
        Return GetObject("Cashbook Transactions", defaultTemplate)
    End Function

#End Region

#Region " Data Retrieval / Saving "

    Public Overrides Function GetReportData() As DataSet
        Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' The same TransactionId that the receipt report sends as a line key goes in here as
            ' @CashbookId, so the caller must pass a cashbook header key. Both Using blocks
            ' dispose their objects when the Return leaves them.
            Using cmd = ConnectionManager.CreateReportCommand(CompanyManager.Connection, "[rpt].[CashbookTransaction]")
                ' Add parameters
                cmd.Parameters.AddWithValue("@CashbookId", TransactionId)

                ' The three names are given to LoadDataSet in the same call as the command. Keep
                ' them in step with the result sets the procedure produces.
                Return LoadDataSet(cmd, {"Company", "Cashbook", "CashbookLineOffset"})
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
