' Loads one read-only line of a purchase invoice or purchase credit from a data reader into a CSLA
' child object whose properties are declared in the generic base class. Child_Fetch records the
' transaction type and hands the reader to one of two loaders. Both loaders use the line type to
' choose which entity's id, code and description fill the shared account fields, and then copy the
' common columns. The credit loader negates quantities and most amounts and derives the ordered
' quantity, so credit lines carry the opposite sign to the reader's values. Any type other than
' invoice or credit throws.
#Region "Imports"

Imports System
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

#End Region

Namespace Creditors.Enquiry

    ''' <summary>
    ''' Marked serializable so CSLA can copy the object, for example when it crosses the data
    ''' portal.
    ''' </summary>
    <Serializable()>
    Public Class PurchaseInvoiceLineInfo
        Inherits PurchaseTransactionLineInfo(Of PurchaseInvoiceLineInfo)

#Region "Constructors"

        ''' <summary>
        ''' Private, so lines cannot be built directly; CSLA creates the instance through reflection
        ''' and then calls Child_Fetch.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Shadows hides the base class member of the same name. CSLA's child data portal picks
        ''' this method by matching the reader and the transaction type passed by the parent.
        ''' </summary>
        Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal PurchaseTransactionType As TransactionType)

            ' The type is stored before either loader runs and before the check below, so it is
            ' already set when the check throws.
            LoadProperty(_TransactionTypeProperty, PurchaseTransactionType)
            ' These are two separate tests rather than an ElseIf chain; a single type value can
            ' match at most one, so exactly one loader runs for a valid type.
            If PurchaseTransactionType = TransactionType.PurchaseInvoice Then FetchInvoice(edr)
            If PurchaseTransactionType = TransactionType.PurchaseCredit Then FetchCredit(edr)

            ' The check comes after the dispatch. For any other type neither loader has run, so no
            ' column has been read when the exception is raised.
            If Not (PurchaseTransactionType = TransactionType.PurchaseInvoice OrElse _
            PurchaseTransactionType = TransactionType.PurchaseCredit) Then

                Throw New InvalidOperationException("PurchaseTransactionType must be a invoice or credit")

            End If

        End Sub

        ''' <summary>
        ''' Reads invoice lines with the reader's values unchanged. Only the id, header id and
        ''' transaction number columns have invoice-specific names, and only this loader reads the
        ''' delivery date.
        ''' </summary>
        Private Sub FetchInvoice(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("PurchaseInvoiceLineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                ' Read as a nullable enum. If the column is null, AccountType is Nothing and none
                ' of the comparisons below is true, so the account, code, description and object
                ' type are left unset.
                LoadProperty(_AccountTypeProperty, .GetNullableEnum(Of PurchaseLineType)("PurchaseLineTypeId"))

                'Account info to ItemCode(Job/Account)
                If (AccountType = PurchaseLineType.JC OrElse _
                AccountType = PurchaseLineType.JS) Then
                    ' JC and JS lines both point at a job. The three account properties hold the
                    ' id, code and description of whichever entity the line refers to, and
                    ' ObjectType records which kind it is.
                    LoadProperty(_AccountProperty, .GetInteger("JobId"))
                    LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Job)

                    'Account info to ItemCode(Account)
                ElseIf (AccountType = PurchaseLineType.GL) Then
                    ' GL lines take the ledger account columns.
                    LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Account)

                    'Account info to ItemCode(ServiceRequest)
                ElseIf (AccountType = PurchaseLineType.SV) Then
                    ' For service requests the request number fills the account code.
                    LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)

                    'Account info to ItemCode(Product/Asset)
                ElseIf (AccountType = PurchaseLineType.IC OrElse _
                AccountType = PurchaseLineType.SP) Then
                    ' IC and SP lines share the product columns. Only this branch loads the unit
                    ' of measure, so the unit fields stay at their defaults for every other line
                    ' type.
                    LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                    LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                    LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Product)

                    'Account info to ItemCode(FixedAsset)
                ElseIf (AccountType = PurchaseLineType.FA) Then
                    ' FA lines take the fixed asset columns; any line type not listed above leaves
                    ' the account fields unset.
                    LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
                    LoadProperty(_AccountCodeProperty, .GetString("FixedAssetCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("FixedAssetDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.FixedAsset)

                End If

                ' From here on every column is read whatever the line type, so analysis, project,
                ' tax and location values load even when the account branch above loaded nothing.
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                ' The quantity columns have different names from the properties: Quantity comes
                ' from QuantityOrder, delivered from QuantityDeliver and invoiced from
                ' QuantityInvoice.
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrder"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDeliver"))
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoice"))
                ' All monetary values come from the Foreign-prefixed columns, in both loaders.
                LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal"))
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                LoadProperty(_CostProperty, .GetDecimal("ForeignCost"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("ForeignDiscount"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                ' Only invoice lines carry a delivery date; FetchCredit never loads it.
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' The header id comes from the invoice key, which ties the line to its invoice
                ' header.
                LoadProperty(_HeaderIdProperty, .GetInteger("PurchaseInvoiceId"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                ' The pricing method is read as a non-nullable enum, unlike the line type above.
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                LoadProperty(_SourceOrderNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("PurchaseOrderReference"))
                ' The transaction number is the invoice number, so both transaction types show
                ' their own document number in the same property.
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseInvoiceNumber"))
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
        ''' Mirrors FetchInvoice, with the same account mapping and the same common columns. The
        ''' differences are the credit-specific key, header and number columns, negated quantities
        ''' and amounts, a derived ordered quantity, and no delivery date.
        ''' </summary>
        Private Sub FetchCredit(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("PurchaseCreditLineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                ' Unlike the invoice loader, the line type is read as a non-nullable enum and then
                ' wrapped in a nullable, so a credit line always has a line type and one of the
                ' branches below can apply.
                LoadProperty(_AccountTypeProperty, New Core.Enumerations.PurchaseLineType?(.GetEnum(Of PurchaseLineType)("PurchaseLineTypeId")))

                'Account info to ItemCode(Job/Account)
                If (AccountType = PurchaseLineType.JC OrElse _
                AccountType = PurchaseLineType.JS) Then
                    LoadProperty(_AccountProperty, .GetInteger("JobId"))
                    LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Job)

                    'Account info to ItemCode(Account)
                ElseIf (AccountType = PurchaseLineType.GL) Then
                    LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Account)

                    'Account info to ItemCode(ServiceRequest)
                ElseIf (AccountType = PurchaseLineType.SV) Then
                    LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)

                    'Account info to ItemCode(Product/Asset)
                ElseIf (AccountType = PurchaseLineType.IC OrElse _
                AccountType = PurchaseLineType.SP) Then
                    LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                    LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                    LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                    LoadProperty(_ObjectTypeProperty, ObjectType.Product)

                    'Account info to ItemCode(FixedAsset)
                ElseIf (AccountType = PurchaseLineType.FA) Then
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
                ' Credit and return quantities are negated. For example, a QuantityCredit of 5
                ' loads QuantityInvoiced as -5, and a QuantityReturn of 2 loads QuantityDelivered
                ' as -2.
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityCredit") * -1)
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityReturn") * -1)

                ' A line linked to an order line (SourceOrderLineId greater than zero) nets the
                ' returned quantity out of the backorder quantity before negating. For example, a
                ' backorder of 10 with a return of 4 gives (10 - 4) * -1 = -6. An unlinked line
                ' with a backorder of 3 gives -3.
                If (.GetInteger("SourceOrderLineId") > 0) Then
                    LoadProperty(_QuantityProperty, (.GetDecimal("QuantityBackorder") - .GetDecimal("QuantityReturn")) * -1)
                Else
                    LoadProperty(_QuantityProperty, (.GetDecimal("QuantityBackorder")) * -1)
                End If

                ' Unit costs and the line cost keep the reader's sign. Only the total, discount
                ' amount and tax are negated below, so a ForeignTotal of 100 loads as -100 while a
                ' ForeignCost of 100 stays 100.
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
                LoadProperty(_CostProperty, .GetDecimal("ForeignCost"))
                LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal") * -1)
                ' The discount percentage is a rate, not an amount, so it is not negated even
                ' though the discount amount on the next line is.
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("ForeignDiscount") * -1)
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                ' Tax is negated like the total, so a credit's tax reduces any sum taken together
                ' with invoice lines.
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax") * -1)
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' The header id comes from the credit key, in the same property that holds the
                ' invoice id for invoice lines.
                LoadProperty(_HeaderIdProperty, .GetInteger("PurchaseCreditId"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                LoadProperty(_SourceOrderNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("PurchaseOrderReference"))
                ' The credit number fills TransactionNumber, in the same place as the invoice
                ' number on invoice lines.
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseCreditNumber"))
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
