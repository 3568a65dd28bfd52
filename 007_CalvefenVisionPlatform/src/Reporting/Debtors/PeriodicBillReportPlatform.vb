' Supplies the data for printing one periodic bill. A caller obtains an instance through GetReport
' and sets TransactionId and TransactionType, either directly or through ITransactionReporting.
' GetReportData then sends both values to the periodic bill procedure. Both properties are read
' when the query runs, so they must be set first.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Reporting.Framework

Namespace Reporting.Debtors

    <Serializable()> Public Class PeriodicBillReportPlatform : Inherits ReportingBusinessBase(Of PeriodicBillReportPlatform)
        Implements ITransactionReporting

#Region " Business Methods & Properties "

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_TransactionIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal Value As TransactionType)
                SetProperty(_TransactionTypeProperty, Value)
            End Set
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that code outside the class cannot construct the report directly; GetReport
        ''' is the way in.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function GetReport(ByVal defaultTemplate As String) As PeriodicBillReportPlatform
            ' Uses the fixed report name "Sales PeriodicBill" with the caller's template; the
            ' inherited GetObject builds the instance.
            Return GetObject("Sales PeriodicBill", defaultTemplate)
        End Function

#End Region

#Region " Report Data "

        Public Overrides Function GetReportData() As DataSet
            ' The command and then the manager are disposed when Return leaves the Using blocks,
            ' after the data set has been loaded.
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(manager.Connection, "[rpt].[PeriodicBill]")
                    ' Unlike the customer journal, this procedure needs both the id and the type
                    ' of the transaction.
                    command.Parameters.AddWithValue("@TransactionId", TransactionId)
                    ' AddWithValue receives the TransactionType enum value, which SqlClient sends
                    ' as its underlying integer.
                    command.Parameters.AddWithValue("@TransactionType", TransactionType)

                    ' These ten names are given to LoadDataSet together with the command, so
                    ' adding or removing a table name has to match what the procedure returns.
                    Return LoadDataSet(command, New String() {"Company", "Customer",
                                                              "DeliveryCustomer", "InvoiceCustomer",
                                                              "Transaction", "TransactionLine",
                                                              "ProductTable", "AccountTable",
                                                              "Pictures", "ProductBinsExpanded"})
                End Using
            End Using
        End Function

#End Region

    End Class
End Namespace
