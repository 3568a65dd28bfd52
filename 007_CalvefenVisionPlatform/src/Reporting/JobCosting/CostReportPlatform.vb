' Supplies the data for the job cost report: the TransactionId held through the
' ITransactionReporting members selects one job cost record, and GetReportData runs the
' [rpt].[JobCost] procedure with it on the Platform company connection, returning the results as a
' DataSet with sixteen named tables. Code outside the class gets instances only through GetReport,
' because the constructor is private.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace Reporting.JobCosting

    <Serializable()>
    Public Class CostReportPlatform
        Inherits ReportingBusinessBase(Of CostReportPlatform)
        Implements ITransactionReporting

#Region " Business Methods "

        ''' <summary>
        ''' TransactionId is the only value GetReportData sends to the procedure; TransactionType is
        ''' kept on the object but is not passed on by the code here.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) =
            RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)

        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal value As TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Private, so code outside the class has to go through GetReport to obtain an instance.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Passes the fixed report name "Job Cost" and the caller's template to the base GetObject
        ''' and returns whatever it builds.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As CostReportPlatform
            Return GetObject("Job Cost", defaultTemplate)
        End Function

#End Region

#Region " Data Access & Factory Methods "

        ''' <summary>
        ''' The connection manager and the command are both disposed by the Using blocks once the
        ''' DataSet is returned, so the DataSet must already hold everything the report needs.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            Using Cmgr As Csla.Data.ConnectionManager(Of SqlConnection) =
                    ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using Cmd As SqlCommand = ConnectionManager.CreateReportCommand(Cmgr.Connection, "[rpt].[JobCost]")
                    ' TransactionId must be set before this call, since it is sent as @JobCostId
                    ' and its Integer default is 0.
                    Cmd.Parameters.AddWithValue("@JobCostId", TransactionId)

                    ' The sixteen names, from Company through ProductBinsExpanded, go to
                    ' LoadDataSet along with the command to name the procedure's results.
                    Return LoadDataSet(Cmd, "Company",
                                       "JobTable",
                                       "Cost",
                                       "CostLine",
                                       "ProductTable",
                                       "AccountTable",
                                       "SupplierTable",
                                       "CustomerTable",
                                       "StaffTable",
                                       "PicturesList",
                                       "SerialNumbersTable",
                                       "LotNumbersTable",
                                       "RecipeTable",
                                       "MaterialTable",
                                       "BarcodeTable",
                                       "ProductBinsExpanded"
                                       )
                End Using
            End Using
        End Function


#End Region

    End Class 'CostReportPlatform (root object)

End Namespace
