Imports System.Data.SqlClient
Imports System.Reflection
Imports Csla

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.Creditors
  ''' <summary>
  ''' Loads one purchase requisition for printing. TransactionId selects the requisition.
  ''' TransactionType is held for ITransactionReporting and is not sent to the procedure.
  ''' </summary>
  <Serializable()>
  Public Class PurchaseRequisitionReportPlatform

    Inherits ReportingBusinessBase(Of PurchaseRequisitionReportPlatform)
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

    ''' <summary>
    ''' Private, so code outside the class cannot call New and must use GetReport. The base
    ''' constructor is still called implicitly.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Shadows hides the base GetReport, so callers get a PurchaseRequisitionReportPlatform.
    ''' </summary>
    Public Shared Shadows Function GetReport(ByVal defaultTemplate As String) As PurchaseRequisitionReportPlatform
      Return GetObject("Purchase Requisition", defaultTemplate)
    End Function

    ''' <summary>
    ''' Runs procedure rptPurchaseRequisition that returns two datasets with an empty TransactionReporting table.
    ''' </summary>
    ''' <returns>Two datasets. The first one have one table with the commpany information. 
    ''' Second one inly returns two tables, Supplier (information related to the transaction) and SerialNumberTable. 
    ''' Third dataset has four tables, PurchaseRequisitionLine which holds information of the purchase requisition details and
    ''' three more tables that support Inventory, Job and Fixed Assets. It also returns three more tables related to Pictures,
    ''' and fixed asset information.
    ''' </returns>
    ''' <remarks>Tables holding information related to the transaction will be set up in the main report as they share same information 
    ''' since they are the same synonyms.</remarks>
    Public Overrides Function GetReportData() As System.Data.DataSet

      ' Both Using blocks dispose on return. The filled DataSet stays usable because it holds no
      ' connection.
      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command As SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[PurchaseRequisition]")

          ' The transaction id is the only procedure parameter.
          command.Parameters.AddWithValue("@PurchaseRequisitionId", Me.TransactionId)
          ' Ten table names are given, with a single SupplierTable and no BarcodeTable.
          Return LoadDataSet(command, "Company", "SupplierTable", "Requisition", "RequisitionLine", "ProductTable", "AccountTable", "JobTable", "Pictures", "FixedAssetTable", "ProductBinsExpanded")

        End Using
      End Using

    End Function

#End Region

  End Class
End Namespace
