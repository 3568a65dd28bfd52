' Maps one row of the customer invoice-history line results into a read-only sales line object.
' The list loader moves the reader to a row, then passes it to the inherited GetObject factory.
' Child_Fetch then fills the object in three stages. It first loads the fields every line has,
' such as header, audit and transaction data. Next, the sales line type decides which columns fill
' the shared account id, code, description and object type. Last, it loads the analysis,
' representative, project, quantity, pricing, tax, source-document and margin values.
Imports Csla
Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Core
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Enquiry


    ''' <summary>
    ''' The  invoice line information that should be used on the summary 
    ''' </summary>
    <Serializable()>
    Public Class SalesInvoiceLineInfo
        Inherits SalesTransactionLineInfo(Of SalesInvoiceLineInfo)

#Region " Constructor /Factory methods "

        ''' <summary>
        ''' Private, so instances come only through the inherited GetObject factory, which the
        ''' invoice list calls once for each row it reads.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Child Data Portal methods "

        ''' <summary>
        ''' Reads only the current row and never calls Read, so the caller must advance the reader
        ''' first. LoadProperty sets values directly without running authorization or business
        ''' rules, which suits a read-only object.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                Me.LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                Me.LoadProperty(_HeaderIdProperty, .GetInteger("HeaderId"))
                Me.LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                Me.LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                Me.LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                Me.LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                Me.LoadProperty(_ReferenceProperty, .GetString("Reference"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                Me.LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                Me.LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
                ' Id is the line's own key, taken from LineId, while HeaderId links the line to
                ' its invoice header.
                Me.LoadProperty(_IdProperty, .GetInteger("LineId"))
                Me.LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                ' AccountType must be loaded before the Select Case, because the Select Case reads
                ' it back through the property to decide which column set fills the account
                ' fields.
                Me.LoadProperty(_AccountTypeProperty, .GetEnum(Of SalesLineType)("SalesLineTypeId"))
                ' Example: a row whose SalesLineTypeId maps to SalesLineType.GL takes AccountId,
                ' AccountCode and AccountDescription and is marked ObjectType.Account. A type that
                ' matches none of the cases loads no account fields and leaves ObjectType at its
                ' default.
                Select Case AccountType
                    Case SalesLineType.JC
                        Me.LoadProperty(_AccountProperty, .GetInteger("JobId"))
                        Me.LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                        Me.LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                        Me.LoadProperty(_ObjectTypeProperty, ObjectType.Job)
                    Case SalesLineType.GL
                        Me.LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                        Me.LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        Me.LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                        Me.LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                    ' IC, SP and IR all read the product columns, and this is the only case that
                    ' loads unit-of-measure values, so other line types keep their defaults there.
                    Case SalesLineType.IC, SalesLineType.SP, SalesLineType.IR
                        Me.LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        Me.LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                        Me.LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                        Me.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        Me.LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                        Me.LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                        Me.LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                    Case SalesLineType.SV
                        Me.LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                        Me.LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                        Me.LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                        Me.LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)
                    ' SB reuses the service request number and description as code and
                    ' description, but loads no account id and sets ObjectType.None, so no linked
                    ' object is identified.
                    Case SalesLineType.SB
                        Me.LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                        Me.LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                        Me.LoadProperty(_ObjectTypeProperty, ObjectType.None)
                End Select
                ' Everything from here on loads whatever the line type.
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                Me.LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                Me.LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                Me.LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                Me.LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                Me.LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                Me.LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                Me.LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                Me.LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                ' The quantity columns are named QuantityInvoice, QuantityDeliver and
                ' QuantityOrder; the last one feeds the general Quantity property.
                Me.LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoice"))
                Me.LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDeliver"))
                Me.LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrder"))
                ' Money values are read with the nullable reader methods, so a database NULL stays
                ' distinct from zero, whereas the quantities above use GetDecimal.
                Me.LoadProperty(_UnitChargeExclusiveProperty, .GetNullableDecimal("UnitChargeExclusive"))
                Me.LoadProperty(_ChargeProperty, .GetNullableDecimal("Charge"))
                Me.LoadProperty(_TotalProperty, .GetNullableDecimal("Total"))
                Me.LoadProperty(_UnitChargeInclusiveProperty, .GetNullableDecimal("UnitChargeInclusive"))
                Me.LoadProperty(_DiscountPercentageProperty, .GetNullableDecimal("DiscountPercentage"))
                Me.LoadProperty(_DiscountAmountProperty, .GetNullableDecimal("DiscountAmount"))
                Me.LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                Me.LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                Me.LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                Me.LoadProperty(_TaxProperty, .GetNullableDecimal("Tax"))
                Me.LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
                Me.LoadProperty(_NotesProperty, .GetString("Notes"))
                ' The source document and source order fields link this invoice line back to the
                ' document and order it came from, by id, type, number and line.
                Me.LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                Me.LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                Me.LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                Me.LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                Me.LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                Me.LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                Me.LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                Me.LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                ' Margin and markup figures are loaded as stored and are not recalculated from
                ' charge or total here.
                Me.LoadProperty(_SalesMarginProperty, .GetNullableDecimal("SalesMargin"))
                Me.LoadProperty(_SalesMarkupProperty, .GetNullableDecimal("SalesMarkup"))
                Me.LoadProperty(_GrossMarginProperty, .GetNullableDecimal("GrossMargin"))
                Me.LoadProperty(_SourceOrderNumberProperty, .GetString("SourceOrderNumber"))
                Me.LoadProperty(_SourceOrderReferenceProperty, .GetString("SourceOrderReference"))
            End With

        End Sub

#End Region

    End Class

End Namespace
