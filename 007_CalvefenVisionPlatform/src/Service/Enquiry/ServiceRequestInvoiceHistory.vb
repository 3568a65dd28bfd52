' Exposes the invoice lines of one service request's history for its date range. The list is
' fetched on the first read of LineList and cached in a registered CSLA property. InvalidateData
' clears that cache, so the next read queries again using the current Id, StartDate and EndDate.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceRequestInvoiceHistory
        Inherits ServiceRequestTransactionHistory(Of ServiceRequestInvoiceHistory)
        Implements IInvalidateViewData

#Region " Business Methods "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceRequestInvoiceLineInfoList) = RegisterProperty(Of ServiceRequestInvoiceLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As ServiceRequestInvoiceLineInfoList
            Get
                ' The cache test uses ReadProperty, so the check itself skips the read
                ' authorization that GetProperty applies.
                If ReadProperty(_LineListProperty) Is Nothing Then

                    LoadProperty(_LineListProperty, ServiceRequestInvoiceLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))

                End If

                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Public Overrides Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

            ' Storing Nothing, not an empty list, is what makes the LineList getter fetch again.
            LoadProperty(Of ServiceRequestInvoiceLineInfoList)(_LineListProperty, Nothing)

        End Sub

#End Region

#Region " Common Factory Methods "

        Public Sub New()

        End Sub

#End Region

    End Class

End Namespace
