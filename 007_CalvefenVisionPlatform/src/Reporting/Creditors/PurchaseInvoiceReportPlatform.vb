Imports System.Data.SqlClient
Imports System.Reflection
Imports Csla

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.Creditors
  ''' <summary>
  ''' Loads one purchase invoice for printing. TransactionId selects the invoice. TransactionType is
  ''' held for ITransactionReporting and is not sent to the procedure.
  ''' </summary>
  <Serializable()>
  Public Class PurchaseInvoiceReportPlatform

    Inherits ReportingBusinessBase(Of PurchaseInvoiceReportPlatform)
    Implements ITransactionReporting

#Region " Properties "

    Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
    <ReportSelection("Transaction")>
    Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
      Get
        Return GetProperty(_TransactionIdProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_TransactionIdProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
    Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
      Set(ByVal value As TransactionType)
        SetProperty(_TransactionTypeProperty, value)
      End Set
    End Property


#End Region

#Region " Methods "

    Public Sub New()

      MyBase.New()

    End Sub

    ''' <summary>
    ''' Shadows hides the base GetReport, so callers get a PurchaseInvoiceReportPlatform. "Purchase
    ''' Invoice" is the report name passed to GetObject.
    ''' </summary>
    Public Shared Shadows Function GetReport(ByVal defaultTemplate As String) As PurchaseInvoiceReportPlatform
      Return GetObject("Purchase Invoice", defaultTemplate)
    End Function

    ''' <summary>
    ''' Runs procedure rptPurchaseInvoice that returns four datasets with an empty TransactionReporting table.
    ''' </summary>
    ''' <returns>Four datasets. The first one have one table with the commpany information. 
    ''' Second one inly returns three tables, Supplier (information related to the transaction),SupplierInvoiceAddress (Holds the information of the supplier invoice address)
    ''' and SerialNumberTable. Third one Holds Purchase invoice table with purchase invoice header information. 
    ''' Fourth dataset has four tables, PurchaseInvoiceLine which holds information of the purchase invoice details and
    ''' three more tables that support Inventory, Job and Fixed Assets. It also returns three more tables related to Pictures,
    ''' and fixed asset information.
    ''' </returns>
    ''' <remarks>Tables holding information related to the transaction will be set up in the main report as they share same information 
    ''' since they are the same synonyms.</remarks>
    Public Overrides Function GetReportData() As System.Data.DataSet

      ' Both Using blocks dispose on return. The filled DataSet stays usable because it holds no
      ' connection.
      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command As SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[PurchaseInvoice]")

          ' The transaction id is the only procedure parameter.
          command.Parameters.AddWithValue("@PurchaseInvoiceId", Me.TransactionId)
          ' Fourteen table names are given, including serial and lot number tables and
          ' BarcodeTable.
          Return LoadDataSet(command, "Company", "OrderSupplierTable", "InvoiceSupplierTable", "Invoice", "InvoiceLine", "ProductTable", "AccountTable", "SerialNumbersTable", "LotNumbersTable", "JobTable", "Pictures", "FixedAssetTable", "BarcodeTable", "ProductBinsExpanded")

        End Using
      End Using


    End Function

#End Region

  End Class
End Namespace
