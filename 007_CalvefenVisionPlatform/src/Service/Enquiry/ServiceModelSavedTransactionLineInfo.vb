' Maps one row of the saved transaction lines query onto a read-only line item whose properties
' are declared in the generic transaction line base class. The list's fetch hands each reader row
' to GetObject, and Child_Fetch copies the transaction header columns, the party, the audit fields
' and then the line's own values out of that row. The party's object type is not read from the
' data but derived from the transaction type, so the transaction type must be loaded first.
Imports System
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient


Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceModelSavedTransactionLineInfo
        Inherits ServiceModelTransactionLineInfo(Of ServiceModelSavedTransactionLineInfo)

#Region " Constructor "
        ''' <summary>
        ''' Creates an instance of the object
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region " Data Access (Private, only called by base class)"

        ''' <summary>
        ''' Child_Fetch
        ''' </summary>
        ''' <param name="edr"></param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Loaded first because the Select Case below reads TransactionType back to decide the
            ' party's object type.
            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(_TransactionIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))

            LoadProperty(_PartyProperty, edr.GetInteger("PartyId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("PartyCode"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("PartyName"))
            ' Purchase order, delivery, invoice and requisition rows point at a supplier; every
            ' other value, including any type added to the enumeration later, is treated as a
            ' customer.
            Select Case TransactionType()
                Case TransactionType.PurchaseOrder, TransactionType.PurchaseDelivery, TransactionType.PurchaseInvoice,
                    TransactionType.PurchaseRequisition
                    LoadProperty(_PartyObjectTypeProperty, ObjectType.Supplier)
                Case Else
                    LoadProperty(_PartyObjectTypeProperty, ObjectType.Customer)
            End Select


            ' Audit dates use the non-nullable getter, unlike TransactionDate and DeliveryDate, so
            ' the query must return a value for them on every row.
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            'Line Fields
            LoadProperty(_IdProperty, edr.GetInteger("LineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))

            LoadProperty(_QuantityProperty, edr.GetNullableDecimal("Quantity"))
            ' Column names differ from property names here: UnitPrice and UnitPriceIncl fill the
            ' exclusive and inclusive unit costs, and Price fills the extended price.
            LoadProperty(_UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitPrice"))
            LoadProperty(_UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitPriceIncl"))
            LoadProperty(_ExtendedPriceProperty, edr.GetNullableDecimal("Price"))

            LoadProperty(_DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            ' Discount holds the amount, kept apart from DiscountPercentage; quantity and money
            ' fields are all read as nullable decimals.
            LoadProperty(_DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            LoadProperty(_TaxProperty, edr.GetNullableDecimal("Tax"))
            LoadProperty(_TotalProperty, edr.GetNullableDecimal("Total"))

            ' Analysis code, project and tax code each load an id plus its code and description
            ' text, so the line carries them without another lookup.
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

        End Sub

#End Region

    End Class

End Namespace
