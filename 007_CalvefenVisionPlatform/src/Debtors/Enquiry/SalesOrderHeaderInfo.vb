' Maps one row of the customer order-history header results into a read-only sales order header.
' The list loader supplies a reader already moved to the row, together with a transaction type.
' Child_Fetch copies the row's columns into the inherited header properties and derives a
' completed flag from the order status.
Imports Csla
Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Core
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Enquiry

    ''' <summary>
    ''' This is the Child Object of the Header that is shown on the order summary that we need 
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SalesOrderHeaderInfo
        Inherits SalesTransactionHeaderInfo(Of SalesOrderHeaderInfo)

#Region " Constructor /Factory methods "

        ''' <summary>
        ''' Private, so instances come only through the inherited GetObject factory, which the
        ''' header list calls once for each row.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Child Data Portal methods "

        ''' <summary>
        ''' Reads only the current row and does not advance the reader; the second argument carries
        ''' the type, because no column in the row holds it.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal salesTransactionType As TransactionType)
            With edr
                ' The transaction type comes from the caller, and the header list always passes
                ' TransactionType.SalesOrder.
                Me.LoadProperty(_TransactionTypeProperty, salesTransactionType)
                ' SalesOrderId supplies both Id here and SourceOrderId at the end, so for an order
                ' header the two always hold the same value.
                Me.LoadProperty(_IdProperty, .GetInteger("SalesOrderId"))
                Me.LoadProperty(_TransactionNumberProperty, .GetString("SalesOrderNumber"))
                Me.LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                Me.LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                Me.LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                Me.LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                Me.LoadProperty(_ReferenceProperty, .GetString("Reference"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' Total is taken from the ForeignTotal column, and Discount from
                ' DiscountPercentage, so Discount holds a percentage rather than an amount.
                Me.LoadProperty(_TotalProperty, .GetNullableDecimal("ForeignTotal"))
                Me.LoadProperty(_DiscountProperty, .GetNullableDecimal("DiscountPercentage"))
                Me.LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))
                Me.LoadProperty(_NoteProperty, .GetString("Notes"))
                Me.LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                Me.LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                Me.LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                Me.LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                Me.LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                Me.LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                Me.LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                Me.LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                Me.LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                Me.LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                Me.LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                Me.LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
                ' Only an OrderStatus of exactly 2 marks the order as used or complete; for
                ' example, a status of 1 or 3 gives False.
                Me.LoadProperty(_TransactionUsedorCompleteProperty, IIf(
                                .GetInteger("OrderStatus") = 2, True, False))
                ' HasDocument is read straight from the row as a boolean flag.
                Me.LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                Me.LoadProperty(_SourceOrderIdProperty, .GetInteger("SalesOrderId"))
            End With

        End Sub

#End Region

    End Class

End Namespace
