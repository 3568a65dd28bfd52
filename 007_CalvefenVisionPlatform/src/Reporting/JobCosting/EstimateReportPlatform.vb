' Builds the data for the job estimate report. GetReport returns a report object for "Job
' Estimate" with the given template. GetReportData runs [rpt].[JobEstimate] for TransactionId and
' loads the results into named tables. It then picks one tax code from the job's customer and
' writes tax and total onto every EstimateLine row. TransactionId must be set before GetReportData
' is called, because it is the command's only parameter.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Common

Namespace Reporting.JobCosting
    <Serializable()> _
    Public Class EstimateReportPlatform
        Inherits ReportingBusinessBase(Of EstimateReportPlatform)
        Implements ITransactionReporting

#Region " Business Methods "

#Region " Properties "

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = _
           RegisterProperty(Of Integer)(Function(d As EstimateReportPlatform) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = _
           RegisterProperty(Of TransactionType)(Function(d As EstimateReportPlatform) d.TransactionType)
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal value As TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Private, so code outside the class gets instances through GetReport.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Public Shared Function GetReport(ByVal defaultTemplate As String) As EstimateReportPlatform
            Return GetObject("Job Estimate", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[JobEstimate]")
                    cmd.Parameters.AddWithValue("@JobEstimateId", Me.TransactionId)

                    Dim ds As DataSet = LoadDataSet(cmd, _
                                                    New String() {"Company", "JobTable", "Estimate", "EstimateLine", "ProductTable", "AccountTable", "SupplierTable", "CustomerTable", _
                                                                  "StaffTable", "PicturesList", "AssemblyTable", "MaterialTable", "RecipeTable", "ProductBinsExpanded"})

                    'Calculate and store tax total against each line
                    Dim defaultTaxCodeId As Integer
                    ' Every JobTable row overwrites defaultTaxCodeId, so with several rows the
                    ' last one decides. With no rows it stays 0.
                    For Each dr As DataRow In ds.Tables("JobTable").Rows
                        Dim customer As CustomerDetailInfo
                        ' A null CustomerId is looked up as customer 0.
                        customer = CustomerDetailInfo.GetObject(If(IsDBNull(dr("CustomerId")), 0, Convert.ToInt32(dr("CustomerId"))))
                        If customer.IsValid Then
                            ' A TaxStatus other than these three leaves defaultTaxCodeId as it
                            ' was.
                            Select Case customer.TaxStatus
                                Case CustomerTaxStatus.Taxable
                                    ' The customer's own tax code wins when its id is positive.
                                    ' Otherwise the job's TaxCodeId is used, falling back to the
                                    ' configured taxable code when that is null.
                                    If customer.TaxCode.Id > 0 Then
                                        defaultTaxCodeId = customer.TaxCode.Id
                                    Else
                                        defaultTaxCodeId = If(IsDBNull(dr("TaxCodeId")), DefaultManager.GetManager().DR.TaxableTaxCode, Convert.ToInt32(dr("TaxCodeId")))
                                    End If
                                Case CustomerTaxStatus.Export
                                    defaultTaxCodeId = DefaultManager.GetManager().DR.ExportTaxCode
                                Case CustomerTaxStatus.NonTaxable
                                    defaultTaxCodeId = DefaultManager.GetManager().DR.NonTaxableTaxCode
                            End Select
                        Else
                            ' If the customer lookup is not valid, the job's TaxCodeId is used, or
                            ' the taxable default when it is null.
                            defaultTaxCodeId = If(IsDBNull(dr("TaxCodeId")), DefaultManager.GetManager().DR.TaxableTaxCode, Convert.ToInt32(dr("TaxCodeId")))
                        End If
                    Next

                    ' Charge is taken as the tax-exclusive amount. For example, a Charge of 100
                    ' whose code yields 15 tax gives Tax 15 and Total 115.
                    For Each dr As DataRow In ds.Tables("EstimateLine").Rows
                        Dim lineTotal = Convert.ToDecimal(dr("Charge"))
                        ' The same tax code and base-currency decimal count apply to every line,
                        ' whatever the line's product.
                        Dim tax = TaxEngine.CalculateExclusiveTax(lineTotal, defaultTaxCodeId, Platform.Common.CurrencyDetailInfo.GetBaseCurrency().Decimals).TotalTax
                        dr("Tax") = tax
                        dr("Total") = lineTotal + tax
                    Next

                    ' The connection and command are disposed on leaving the Using blocks, but the
                    ' filled DataSet stays usable.
                    Return ds
                End Using
            End Using
        End Function

#End Region

    End Class
End Namespace
