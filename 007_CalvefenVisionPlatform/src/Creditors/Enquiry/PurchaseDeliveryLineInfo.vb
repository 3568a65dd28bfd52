' Turns one data-reader row into a purchase transaction line, using one class for both delivery
' lines and return lines. Child_Fetch records the transaction type and hands the row to
' FetchDelivery or FetchReturn. Each of those maps columns onto inherited properties through
' LoadProperty. Each first uses the line type to pick which id, code and description columns fill
' the account fields, then loads the shared analysis, project, tax, source, location and audit
' fields. The return path negates quantities and money amounts, adds no landed cost and loads no
' delivery date.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Creditors.Enquiry

    <Serializable()>
    Public Class PurchaseDeliveryLineInfo
        Inherits PurchaseTransactionLineInfo(Of PurchaseDeliveryLineInfo)

#Region "Factory Methods"

#Region "Constructor"

        ''' <summary>
        ''' Being private, it keeps outside code from building a line with New; in this class the
        ''' only way values get in is Child_Fetch.
        ''' </summary>
        Private Sub New()
            ' require use of factor methods
        End Sub

#End Region

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Callers must pass PurchaseDelivery or PurchaseReturn, because the two paths read
        ''' different id, header and number columns and the return path flips signs. Any other type
        ''' throws.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal PurchaseTransactionType As Enumerations.TransactionType)
            ' The type is loaded before the branch, so it is already set on the object even when
            ' the Else branch throws.
            LoadProperty(_TransactionTypeProperty, PurchaseTransactionType)
            If PurchaseTransactionType = Enumerations.TransactionType.PurchaseDelivery Then
                FetchDelivery(edr)
            ElseIf PurchaseTransactionType = Enumerations.TransactionType.PurchaseReturn Then
                FetchReturn(edr)
            Else
                ' A type such as an invoice reaches here and fails fast, rather than reading
                ' columns that may not exist in its row.
                Throw New InvalidOperationException("PurchaseTransactionType must be a delivery or return")
            End If

        End Sub

        ''' <summary>
        ''' Reads a delivery row as stored, with no sign changes, except that landed cost is folded
        ''' into Cost.
        ''' </summary>
        Private Sub FetchDelivery(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' Id comes from the delivery line key; FetchReturn reads the return line key
                ' instead, so the two paths share the Id property but not the column.
                LoadProperty(_IdProperty, .GetInteger("PurchaseDeliveryLineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                ' The line type is nullable. When it is null or matches none of the branches
                ' below, no account, code, description or object type is loaded for the line.
                LoadProperty(_AccountTypeProperty, .GetNullableEnum(Of PurchaseLineType)("PurchaseLineTypeId"))
                ' JC and JS both read job columns and tag the line as a Job, so callers can't tell
                ' the two apart from ObjectType alone; AccountType still holds the original value.
                If AccountType = PurchaseLineType.JC OrElse AccountType = PurchaseLineType.JS Then
                    'Job
                    LoadProperty(_AccountProperty, .GetInteger("JobId"))
                    LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Job)
                ElseIf AccountType = PurchaseLineType.GL Then
                    'GL Account
                    LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                ElseIf AccountType = PurchaseLineType.SV Then
                    'Service Request
                    LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)
                ElseIf AccountType = PurchaseLineType.IC OrElse AccountType = PurchaseLineType.SP Then
                    'Product or Memo
                    LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                    ' Unit of measure is loaded only for IC and SP lines; every other line type
                    ' leaves these three properties unloaded.
                    LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                    LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                ElseIf AccountType = PurchaseLineType.FA Then
                    'Fixed Assset
                    LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
                    LoadProperty(_AccountCodeProperty, .GetString("FixedAssetCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("FixedAssetDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.FixedAsset)
                End If

                ' From here on, fields load whatever the line type is, including when no account
                ' branch ran.
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                ' Quantity holds the ordered quantity and QuantityDelivered the delivered
                ' quantity, both unsigned, while FetchReturn derives Quantity quite differently.
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrder"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDeliver"))
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                ' Cost includes landed cost, e.g. ForeignCost 100.00 plus ForeignLandedCost 12.50
                ' gives 112.50. Total is read as stored and is not recomputed from it.
                LoadProperty(_CostProperty, .GetDecimal("ForeignCost") + .GetDecimal("ForeignLandedCost"))
                LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("ForeignDiscount"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                ' Only the delivery path reads a delivery date, and it may be null.
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))

                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' HeaderId links the line to its delivery header; the return path reads the return
                ' header id into the same property.
                LoadProperty(_HeaderIdProperty, .GetInteger("PurchaseDeliveryId"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                ' Unlike the line type, the pricing method is read as a non-nullable enum.
                LoadProperty(_PricingMethodProperty, .GetEnum(Of Enumerations.PricingMethod)("PricingMethodId"))
                LoadProperty(_SourceOrderNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("PurchaseOrderReference"))

                ' TransactionNumber and the audit fields that follow come from the header columns
                ' repeated on each line row.
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseDeliveryNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))

            End With
        End Sub

        ''' <summary>
        ''' Follows the same account mapping and shared fields as FetchDelivery. Quantities and
        ''' money amounts are negated, while unit costs and discount percentage are left as read.
        ''' </summary>
        Private Sub FetchReturn(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' Id comes from the return line key, not the delivery line key.
                LoadProperty(_IdProperty, .GetInteger("PurchaseReturnLineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                LoadProperty(_AccountTypeProperty, .GetNullableEnum(Of PurchaseLineType)("PurchaseLineTypeId"))
                If AccountType = PurchaseLineType.JC OrElse AccountType = PurchaseLineType.JS Then
                    'Job
                    LoadProperty(_AccountProperty, .GetInteger("JobId"))
                    LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Job)
                ElseIf AccountType = PurchaseLineType.GL Then
                    'GL Account
                    LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                ElseIf AccountType = PurchaseLineType.SV Then
                    'Service Request
                    LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)
                ElseIf AccountType = PurchaseLineType.IC OrElse AccountType = PurchaseLineType.SP Then
                    'Product or Memo
                    LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                    LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                    LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                ElseIf AccountType = PurchaseLineType.FA Then
                    'Fixed Assset
                    LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
                    LoadProperty(_AccountCodeProperty, .GetString("FixedAssetCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("FixedAssetDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.FixedAsset)
                End If

                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                'Return Dialog
                'Line from Source document is only ever negative
                If .GetInteger("SourceOrderLineId") > 0 Then
                    ' A line tied to a source order gets the outstanding back order minus what
                    ' this return takes, e.g. back order 10 and return 4 give 6. Otherwise
                    ' Quantity is the back order negated, so 10 becomes -10. A SourceOrderLineId
                    ' of zero or below takes that second path.
                    LoadProperty(_QuantityProperty, .GetDecimal("QuantityBackOrder") - .GetDecimal("QuantityReturn"))
                Else
                    LoadProperty(_QuantityProperty, .GetDecimal("QuantityBackOrder") * -1)
                End If

                ' The returned quantity is stored negated in QuantityDelivered, e.g. 4 becomes -4,
                ' so it can be summed with delivery lines.
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityReturn") * -1)
                ' Unit costs keep their stored sign; only extended amounts are negated below.
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
                ' Cost is only the negated ForeignCost; unlike deliveries, no landed cost is
                ' added.
                LoadProperty(_CostProperty, -1 * .GetDecimal("ForeignCost"))
                LoadProperty(_TotalProperty, -1 * .GetDecimal("ForeignTotal"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                ' The discount amount comes from the Discount column, not ForeignDiscount as on
                ' deliveries, and is negated like the other amounts.
                LoadProperty(_DiscountAmountProperty, -1 * .GetDecimal("Discount"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                ' Tax is negated to match Cost and Total, so a line's signs stay consistent.
                LoadProperty(_TaxProperty, -1 * .GetDecimal("ForeignTax"))
                ' No delivery date is read for returns, so DeliveryDate stays unloaded on return
                ' lines.
                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))

                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' HeaderId points at the return header here, so code that resolves the header must
                ' check TransactionType to know which table it refers to.
                LoadProperty(_HeaderIdProperty, .GetInteger("PurchaseReturnId"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of Enumerations.PricingMethod)("PricingMethodId"))
                LoadProperty(_SourceOrderNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("PurchaseOrderReference"))

                ' The transaction number is the return number; the audit and reference fields
                ' after it are read the same way as on deliveries.
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseReturnNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))

            End With
        End Sub

#End Region

    End Class

End Namespace
