' Supplies the data for a printed sales order. The shared GetReport factory passes the report name
' "Sales Order" and the caller's template to the base GetObject. The caller then sets
' TransactionId. GetReportData runs [rpt].[SalesOrder] on a platform connection with that id and
' loads the results into a DataSet of named tables.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.Debtors

    <Serializable()> _
Public Class SalesOrderReportPlatform : Inherits ReportingBusinessBase(Of SalesOrderReportPlatform) : Implements ITransactionReporting

    ''' <summary>
    ''' Registering both fields with the CSLA field manager lets GetProperty and SetProperty store
    ''' them, and lets the values travel with the serializable object.
    ''' </summary>
    Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)

    Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
        Get
            Return GetProperty(_TransactionIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TransactionIdProperty, value)
        End Set
    End Property

    Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
        Set(ByVal value As TransactionType)
            SetProperty(_TransactionTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shadows hides the base GetReport, so callers get the result typed as
    ''' SalesOrderReportPlatform.
    ''' </summary>
    Public Shared Shadows Function GetReport(ByVal defaultTemplate As String) As SalesOrderReportPlatform

        Return GetObject("Sales Order", defaultTemplate)

    End Function

    Public Sub New()

        'Nothing For now.

    End Sub

    Public Overrides Function GetReportData() As DataSet

        Using cmgr As ConnectionManager(Of SqlConnection) = GetCompanyManager(ConnectionType.Platform)
            Using cmd As SqlCommand = CreateReportCommand(cmgr.Connection, "[rpt].[SalesOrder]")
                ' TransactionId is an Integer, so an id that was never set is sent as 0, not NULL.
                cmd.Parameters.AddWithValue("@SalesOrderId", TransactionId)
                ' Sixteen table names go to LoadDataSet with the command, so keep this list in
                ' step with the result sets the procedure returns. Both Using blocks dispose the
                ' command and the connection manager once it returns, even on error.
                Return LoadDataSet(cmd, "Company", "Customer", "DeliveryCustomer", "InvoiceCustomer", "Order", "OrderLine", "ProductTable", "AccountTable", "JobTable", "ServiceRequestExpanded", "ServiceItemExpanded", "RecipeTable", "MaterialTable", "Pictures", "BarcodeTable", "ProductBinsExpanded")
            End Using
        End Using

    End Function

End Class

End Namespace
