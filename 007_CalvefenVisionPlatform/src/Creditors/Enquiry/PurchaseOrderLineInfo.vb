' Builds one purchase order line from the current row of a data reader. Child_Fetch uses the
' purchase line type to choose which columns name the line's account and what kind of object it
' is. It then copies the shared amount, tax, location and source document columns, nets quantities
' against credits and returns, and repeats the order header's number, dates and reference on the
' line.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry
    <Serializable()>
    Public Class PurchaseOrderLineInfo
        Inherits PurchaseTransactionLineInfo(Of PurchaseOrderLineInfo)

#Region "Constructor"

        ''' <summary>
        '''  Initializes a new instance of the <see cref="PurchaseOrderLineInfo"/> class.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' The reader must sit on a row that holds every column named below. The transaction type
        ''' is taken from the caller rather than from the row.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, purchaseTransactionType As Enumerations.TransactionType)
            With edr
                LoadProperty(_TransactionTypeProperty, purchaseTransactionType)

                LoadProperty(_IdProperty, .GetInteger("PurchaseOrderLineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))

                ' The line type is loaded first because the Select below reads it back through
                ' AccountType to decide which columns fill the account fields.
                LoadProperty(_AccountTypeProperty, .GetNullableEnum(Of Enumerations.PurchaseLineType)("PurchaseLineTypeId"))
                ' If the type is null or not one of the listed values, no case matches, and the
                ' account, its code, its description and the object type keep their defaults.
                Select Case AccountType
                    ' JC and JS lines both point at a job.
                    Case Enumerations.PurchaseLineType.JC, Enumerations.PurchaseLineType.JS
                        LoadProperty(_AccountProperty, .GetInteger("JobId"))
                        LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                        LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Job)
                    Case Enumerations.PurchaseLineType.GL
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                        LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                        LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Account)
                    Case Enumerations.PurchaseLineType.SV
                        LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                        LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.ServiceRequest)
                    ' IC and SP lines both point at a product. Only these lines load a unit of
                    ' measure; on every other line type the unit fields are left unset.
                    Case Enumerations.PurchaseLineType.IC, Enumerations.PurchaseLineType.SP
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                        LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                        LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Product)
                    Case Enumerations.PurchaseLineType.FA
                        LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
                        LoadProperty(_AccountCodeProperty, .GetString("FixedAssetCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("FixedAssetDescription"))
                        LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.FixedAsset)
                End Select

                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                LoadProperty(_CostProperty, .GetDecimal("ForeignCost"))
                LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("ForeignDiscount"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                ' The delivery date is read as nullable, so a row without a date leaves the
                ' property empty rather than holding a default date.
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' HeaderId, SourceOrderId and SourceOrderLineId come from the line's own order and
                ' line columns, so an order line records itself as its source. SourceOrderLineId
                ' holds the same value as Id.
                LoadProperty(_HeaderIdProperty, .GetInteger("PurchaseOrderId"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("PurchaseOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("PurchaseOrderLineId"))
                ' IsLineOutstanding is an integer; any non-zero value converts to True, meaning
                ' outstanding, and the Not turns that into used or complete. For example, 1 gives
                ' False and 0 gives True.
                LoadProperty(_LineUsedorCompleteProperty, Not (CBool(.GetInteger("IsLineOutstanding")) = True))
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced") - .GetDecimal("QuantityCredited"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered") - .GetDecimal("QuantityReturned"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of Enumerations.PricingMethod)("PricingMethodId"))
                LoadProperty(_SalesOrderIdProperty, .GetInteger("SalesOrderId"))
                LoadProperty(_SalesOrderNumberProperty, .GetString("SalesOrderNumber"))
                ' The order header's number, audit fields, reference and transaction date are
                ' repeated on every line, so a line can be shown without the header list.
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

            End With
        End Sub

#End Region

    End Class
End Namespace
