' Defines the Manufacture Order transaction report. It follows the same shape as the issue report,
' but runs [rpt].[ManufactureOrder] and asks for nine tables, including SalesOrderCustomer. A
' caller gets an instance from GetReport and sets TransactionId through ITransactionReporting
' before calling GetReportData. That method opens a platform company connection, passes the ID as
' a single parameter and returns the loaded DataSet.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.Inventory

    <Serializable()> _
    Public Class ManufactureOrderReportPlatform : Inherits ReportingBusinessBase(Of ManufactureOrderReportPlatform) : Implements ITransactionReporting

#Region " Business Methods "

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        ''' <summary>
        ''' Transaction ID to report.
        ''' </summary>
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The value is stored and exposed through the interface, but GetReportData reads only
        ''' TransactionId.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
        ''' <summary>
        ''' Transaction type.
        ''' </summary>
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal value As TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#Region " Constructor "
        ''' <summary>
        ''' Being private, the constructor leaves the shared GetReport as the entry point for
        ''' outside code.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region " Shared Methods "

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ManufactureOrderReportPlatform
            ' The fixed name "Manufacture Order" and the caller's template are handed to the base
            ' class's GetObject.
            Return ReportingBusinessBase(Of ManufactureOrderReportPlatform).GetObject("Manufacture Order", defaultTemplate)
        End Function

#End Region

#Region " Reporting Overrides "

        ''' <summary>
        '''  Retrieve the <see cref="DataSet"/> that represents the information that will
        ''' be included in this report.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' Disposal runs inner first: the command, then the company manager, whether
            ' LoadDataSet succeeds or throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[ManufactureOrder]")
                    ' If TransactionId was never assigned, 0 is sent unchanged.
                    cmd.Parameters.AddWithValue("@ManufactureOrderId", Me.TransactionId)
                    Return LoadDataSet(cmd, "Company", "SalesOrderCustomer", "ManufactureOrder", "ManufactureOrderLine", "Assemblies", "MaterialTable", "RecipeTable", "ProductPicture", "ProductBinsExpanded")
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
