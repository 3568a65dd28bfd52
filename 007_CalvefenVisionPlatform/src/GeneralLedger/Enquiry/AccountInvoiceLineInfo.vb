' Turns one row from the invoice and credit history procedure into a read-only line carrying
' amounts, tax, analysis, project, party and source-document details. Values are copied column by
' column into properties declared on the shared AccountTransactionLineInfo base, after which the
' loaded PartyType selects the ObjectType. AccountInvoiceLineInfoList asks for one of these per
' row while it walks the reader.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Enquiry


  <Serializable()> _
  Public Class AccountInvoiceLineInfo
    Inherits AccountTransactionLineInfo(Of AccountInvoiceLineInfo)

    ''' <summary>
    ''' Protected so code outside this class and its descendants cannot construct a line directly;
    ''' instances come through the data portal.
    ''' </summary>
    Protected Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Only the data portal's child fetch calls this private method, by reflection; LoadProperty
    ''' writes each value without running rules or setting the dirty flag.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      With edr
        LoadProperty(_IdProperty, .GetInteger("LineId"))
        LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
        LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
        LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
        LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
        LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
        LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
        LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
        LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
        ' The quantity invoiced is read from the QuantityInvoice column here, whereas the delivery
        ' line reads QuantityInvoiced; each name has to match its own procedure's result set.
        LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoice"))
        LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrder"))
        LoadProperty(_QuantityDeliverProperty, .GetDecimal("QuantityDeliver"))
        LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitPriceExclusive"))
        LoadProperty(_ExtendedPriceProperty, .GetDecimal("ExtendedPrice"))
        LoadProperty(_TotalProperty, .GetDecimal("Total"))
        LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitPriceInclusive"))
        LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
        LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
        LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
        LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
        LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
        LoadProperty(_TaxProperty, .GetDecimal("Tax"))
        ' Only DeliveryDate is nullable, so an invoice without a delivery date holds Nothing
        ' instead of a placeholder date.
        LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
        LoadProperty(_NotesProperty, .GetString("Notes"))
        LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
        LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
        LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
        LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
        LoadProperty(_HeaderIdProperty, .GetInteger("HeaderId"))
        LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
        LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
        LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
        LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
        LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
        LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
        LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
        LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
        LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
        LoadProperty(_ReferenceProperty, .GetString("Reference"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        ' GetEnum converts the stored TransactionType and PartyType values to their enumerations;
        ' PartyType must be loaded before the Select Case below reads it.
        LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
        LoadProperty(_PartyTypeProperty, .GetEnum(Of PartyType)("PartyType"))
        LoadProperty(_PartyCodeProperty, .GetString("PartyCode"))
        LoadProperty(_PartyDescriptionProperty, .GetString("PartyDescription"))
        LoadProperty(_PartyIdProperty, .GetInteger("PartyId"))
        LoadProperty(_SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
        LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))


        ' Customer rows become ObjectType.Customer and supplier rows ObjectType.Supplier; for any
        ' other PartyType this block loads nothing, so ObjectType stays at whatever value it had.
        Select Case Me.PartyType
          Case PartyType.Customer : LoadProperty(_ObjectTypeProperty, ObjectType.Customer)
          Case PartyType.Supplier : LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)
        End Select
      End With

    End Sub

  End Class

End Namespace
