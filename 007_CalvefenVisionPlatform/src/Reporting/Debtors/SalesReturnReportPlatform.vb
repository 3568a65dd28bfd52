' Supplies the data for a printed sales return. GetReport passes "Sales Return" and the caller's
' template to the base GetObject. Once TransactionId is set, GetReportData runs
' [rpt].[SalesReturn] on a platform connection with that id and loads the results into a DataSet
' of named tables.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.Debtors

<Serializable()> _
Public Class SalesReturnReportPlatform : Inherits ReportingBusinessBase(Of SalesReturnReportPlatform) : Implements ITransactionReporting

    ''' <summary>
    ''' The registered PropertyInfo fields hold TransactionId and TransactionType in the CSLA field
    ''' manager, so both serialize with the object.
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
    ''' SalesReturnReportPlatform.
    ''' </summary>
    Public Shared Shadows Function GetReport(ByVal defaultTemplate As String) As SalesReturnReportPlatform

        Return GetObject("Sales Return", defaultTemplate)

    End Function

    ''' <summary>
    ''' Unlike the order and quote reports, this constructor is private, so code outside the class
    ''' cannot create an instance with New.
    ''' </summary>
    Private Sub New()

        'Nothing For now.

    End Sub

    Public Overrides Function GetReportData() As DataSet

        Using cmgr As ConnectionManager(Of SqlConnection) = GetCompanyManager(ConnectionType.Platform)
            Using cmd As SqlCommand = CreateReportCommand(cmgr.Connection, "[rpt].[SalesReturn]")
                ' TransactionId is passed as @SalesReturnId, and an unset Integer goes through as
                ' 0.
                cmd.Parameters.AddWithValue("@SalesReturnId", TransactionId)
                ' Seventeen table names go to LoadDataSet, including serial-number, lot-number and
                ' job-transaction tables. Keep the list in step with what [rpt].[SalesReturn]
                ' returns. Disposal of the command and connection manager follows when the Using
                ' blocks end.
                Return LoadDataSet(cmd, "Company", "OrderCustomer", "Customer", "InvoiceCustomer", "Return", "ReturnLine", "ProductTable", "AccountTable", "SerialNumbersTable", "LotNumbersTable", "JobTable", "JobTransaction", "ServiceRequestExpanded", "ServiceItemExpanded", "MaterialTable", "Pictures", "ProductBinsExpanded")
            End Using
        End Using

    End Function

End Class

End Namespace
