' Defines the purchase order part of a fixed asset's transaction history. OrderHistory caches an
' OrderLineInfoList fetched for its date range and Id, and InvalidateData drops that list so the
' next read fetches again. Each OrderLineInfo is filled from one reader row by Child_Fetch, which
' maps purchase order and supplier columns onto the shared transaction line properties.
Imports Csla
Imports Calvefen.Vision.Platform.Common.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Common

Namespace FixedAssets.Enquiry

  <Serializable()> _
  Public Class OrderHistory
    Inherits FixedAssetTransactionHistory(Of OrderHistory)

#Region " Fields "

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of OrderLineInfoList) = RegisterProperty(Of OrderLineInfoList)(Function(c) c.LineList)

#End Region

#Region " Properties "

    ''' <summary>
    ''' Fetched on first read using the history's StartDate, EndDate and Id as the fixed asset id.
    ''' ReadProperty checks for a cached value without authorization, and later reads return that
    ''' cached list until InvalidateData clears it.
    ''' </summary>
    Public ReadOnly Property LineList As OrderLineInfoList
      Get
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, OrderLineInfoList.GetList(StartDate, EndDate, Id))
        End If

        Return GetProperty(_LineListProperty)
      End Get
    End Property

#End Region

    ''' <summary>
    ''' This only empties the cache; the fetch happens on the next LineList read. A list already
    ''' cached keeps the range and data it was fetched with until this is called.
    ''' </summary>
    Public Overrides Sub InvalidateData()
      LoadProperty(_LineListProperty, Nothing)
    End Sub

  End Class

  <Serializable()> _
  Public Class OrderLineInfo
    Inherits FixedAssetTransactionLineInfo(Of OrderLineInfo)

#Region " Child Data Access "

    ''' <summary>
    ''' Maps one row of order line data onto the inherited line properties. The transaction type is
    ''' fixed as PurchaseOrder, and the supplier columns fill the party fields.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
      LoadProperty(_TransactionTypeProperty, TransactionType.PurchaseOrder)
      LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseOrderId"))
      LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseOrderNumber"))
      LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
      LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
      LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
      LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
      LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
      LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
      LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
      LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
      LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
      LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
      LoadProperty(_IdProperty, edr.GetInteger("PurchaseOrderLineId"))
      LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
      LoadProperty(_NotesProperty, edr.GetString("Notes"))
      LoadProperty(_DescriptionProperty, edr.GetString("Description"))
      LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
      ' IsLineOutstanding arrives as an integer and is inverted: 0 gives Completed = True, while
      ' 1, or any other non-zero value, gives Completed = False.
      LoadProperty(_CompletedProperty, Not CBool(edr.GetInteger("IsLineOutstanding")))
      LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityOrdered"))
      LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
      LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
      LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost"))
      LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
      LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
      LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
      LoadProperty(_TotalProperty, edr.GetDecimal("Total"))
      LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
      LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
      LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
      LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
      LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
      LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
      LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
      LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
      LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
      ' The source order ids reuse the PurchaseOrderId and PurchaseOrderLineId columns that also
      ' fill TransactionId and Id, so an order line names itself as its own source.
      LoadProperty(_SourceOrderIdProperty, edr.GetInteger("PurchaseOrderId"))
      LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("PurchaseOrderLineId"))
    End Sub

#End Region

  End Class

End Namespace
