' Builds one read-only header row, either a supplier delivery or a supplier return, from the
' current row of a data reader. Child_Fetch first stores the transaction type and then branches on
' it. The two branches differ only in the id and number column names and in the sign of the total.
' Every other column is read under the same name in both. The property fields it loads are not
' declared here and come through the generic PurchaseTransactionHeaderInfo base.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

    <Serializable()> _
    Public NotInheritable Class PurchaseDeliveryHeaderInfo
        Inherits PurchaseTransactionHeaderInfo(Of PurchaseDeliveryHeaderInfo)

#Region " Constructors & Factory Methods "

        ''' <summary>
        ''' Private so that instances come through the shared GetObject(reader, type) factory, as
        ''' PurchaseDeliveryHeaderInfoList uses it, rather than through New.
        ''' </summary>
        Private Sub New()
        End Sub


#End Region

#Region "  Data Access "

        '''<summary>
        ''' Populates values from the data reader.
        ''' </summary>
        ''' <param name="edr">The data reader.</param>
        ''' <param name="PurchaseTransactionType">The transaction type, a delivery or a return.</param>
        Private Overloads Sub Child_Fetch( _
                                    ByVal edr As Data.ExtendedSafeDataReader, _
                                    ByVal PurchaseTransactionType As Enumerations.TransactionType)

            ' The type is kept on the object so that consumers of a mixed list can tell deliveries
            ' from returns.
            LoadProperty(_TransactionTypeProperty, PurchaseTransactionType)

            With edr
                If PurchaseTransactionType = Enumerations.TransactionType.PurchaseDelivery Then
                    ' Delivery result sets name their key and number columns PurchaseDeliveryId
                    ' and PurchaseDeliveryNumber; the return branch reads its own names instead.
                    LoadProperty(_IdProperty, .GetInteger("PurchaseDeliveryId"))
                    LoadProperty(_TransactionNumberProperty, .GetString("PurchaseDeliveryNumber"))
                    LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                    LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                    LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                    LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))


                    LoadProperty(_ReferenceProperty, .GetString("Reference"))
                    LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                    ' For deliveries the ForeignTotal column is loaded unchanged, so the total
                    ' stays positive here.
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
                    LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                    LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                    LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                ElseIf PurchaseTransactionType = Enumerations.TransactionType.PurchaseReturn Then
                    ' Return rows are read from the same set of columns as deliveries, except that
                    ' the key and number come from PurchaseReturnId and PurchaseReturnNumber.
                    LoadProperty(_IdProperty, .GetInteger("PurchaseReturnId"))
                    LoadProperty(_TransactionNumberProperty, .GetString("PurchaseReturnNumber"))
                    LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                    LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                    LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                    LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))


                    LoadProperty(_ReferenceProperty, .GetString("Reference"))
                    LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                    ' The sign is flipped for returns, so a ForeignTotal of 150.00 loads as
                    ' -150.00. Summing a list that mixes both types then nets returns against
                    ' deliveries.
                    LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal") * -1)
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
                    LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                    LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                    LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                Else
                    ' Any other TransactionType value is rejected, which leaves no object with
                    ' only its type loaded.
                    Throw New InvalidOperationException("PurchaseTransactionType must be a delivery or return")
                End If

            End With


        End Sub

#End Region

    End Class
End Namespace
