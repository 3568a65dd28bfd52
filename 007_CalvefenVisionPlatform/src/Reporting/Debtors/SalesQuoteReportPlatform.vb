' Supplies the data for a printed sales quote. The shared GetReport factory passes the report name
' "Sales Quote" and the caller's template to the base GetObject. The caller then sets
' TransactionId. GetReportData runs [rpt].[SalesQuote] on a platform connection with that id and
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
    Public Class SalesQuoteReportPlatform : Inherits ReportingBusinessBase(Of SalesQuoteReportPlatform) : Implements ITransactionReporting

    ''' <summary>
    ''' Both PropertyInfo fields are the keys GetProperty and SetProperty use, so the values are
    ''' held by the CSLA field manager and serialize with the object.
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
    ''' SalesQuoteReportPlatform.
    ''' </summary>
    Public Shared Shadows Function GetReport(ByVal defaultTemplate As String) As SalesQuoteReportPlatform

        Return GetObject("Sales Quote", defaultTemplate)

    End Function

    Public Sub New()

        'Nothing For now.

    End Sub

    Public Overrides Function GetReportData() As DataSet

        Using cmgr As ConnectionManager(Of SqlConnection) = GetCompanyManager(ConnectionType.Platform)
            Using cmd As SqlCommand = CreateReportCommand(cmgr.Connection, "[rpt].[SalesQuote]")
                ' The id is sent as @SalesQuoteId, and an unset Integer arrives at the procedure
                ' as 0.
                cmd.Parameters.AddWithValue("@SalesQuoteId", TransactionId)
                ' Thirteen table names go to LoadDataSet, so keep this list in step with what
                ' [rpt].[SalesQuote] returns. The Using blocks dispose the command and connection
                ' manager after it returns.
                Return LoadDataSet(cmd, "Company", "Customer", "Quote", "QuoteLine", "ProductTable", "AccountTable", "JobTable", "ServiceRequestExpanded", "ServiceItemExpanded", "RecipeTable", "MaterialTable", "Pictures", "ProductBinsExpanded")
            End Using
        End Using

    End Function

End Class

End Namespace
