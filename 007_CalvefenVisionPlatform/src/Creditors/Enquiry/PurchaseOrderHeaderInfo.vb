' Fills one purchase order header from the current row of a data reader. Child_Fetch copies each
' column into its registered property, except the transaction type, which comes from the caller,
' and two values derived from columns.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry
    <Serializable()>
    Public NotInheritable Class PurchaseOrderHeaderInfo
        Inherits PurchaseTransactionHeaderInfo(Of PurchaseOrderHeaderInfo)

#Region "Constructor"

        ''' <summary>
        '''  Initializes a new instance of the <see cref="PurchaseOrderHeaderInfo"/> class.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Expects the reader to be positioned on a row that has every column named below; this
        ''' method does not advance the reader. The transaction type is not read from the row: the
        ''' caller supplies it, and PurchaseOrderHeaderInfoList asks for PurchaseOrder.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, purchaseTransactionType As Enumerations.TransactionType)
            With edr
                LoadProperty(_TransactionTypeProperty, purchaseTransactionType)
                LoadProperty(_IdProperty, .GetInteger("PurchaseOrderId"))
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal"))
                LoadProperty(_NoteProperty, .GetString("Notes"))
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
                ' Only an OrderStatus of exactly 2 marks the order as used or complete. For
                ' example, 2 gives True, while 1 or 3 gives False.
                LoadProperty(_TransactionUsedorCompleteProperty, If(.GetInteger("OrderStatus") = 2, True, False))
                LoadProperty(_SalesOrderIdProperty, .GetInteger("SalesOrderId"))
                LoadProperty(_SalesOrderNumberProperty, .GetString("SalesOrderNumber"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                ' The source order id is read from the same PurchaseOrderId column as the id, so
                ' an order header names itself as its source order.
                LoadProperty(_SourceOrderIdProperty, .GetInteger("PurchaseOrderId"))
            End With
        End Sub

#End Region
    End Class
End Namespace
