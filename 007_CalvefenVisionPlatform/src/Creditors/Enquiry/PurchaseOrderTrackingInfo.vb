' Copies one row of purchase order tracking data from the reader into this read-only line, loading
' each inherited property from the column of the matching name. The private constructor leaves
' creation to inherited shared members such as GetObject, which PurchaseOrderTrackingInfoList
' calls once for each row of its reader.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry
    <Serializable()> _
    Public NotInheritable Class PurchaseOrderTrackingInfo
        Inherits Calvefen.Vision.Platform.Viewer.Enquiry.OrderTrackingLineInfo(Of PurchaseOrderTrackingInfo)

#Region " Validation Rules "

#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

        Private Sub New()
            'Require factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads only the row the reader is already on. The caller advances the reader, so this
        ''' method must not call Read itself.
        ''' </summary>
        Protected Friend Overrides Sub OnFetch(ByVal edr As Data.ExtendedSafeDataReader)
            With edr
                Me.LoadProperty(_IdProperty, .GetInteger("LineNo"))
                Me.LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                Me.LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))
                Me.LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                ' TransactionTypeId is converted to the TransactionType enumeration. It is kept
                ' apart from the TransactionType text column loaded above, and neither value is
                ' derived from the other.
                Me.LoadProperty(_TransactionTypeIdProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                Me.LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                Me.LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                Me.LoadProperty(_IsLineOutstandingProperty, .GetInteger("IsLineOutstanding"))
                Me.LoadProperty(_LedgerCodeProperty, .GetString("LedgerCode"))
            End With
        End Sub

#End Region

    End Class

End Namespace
