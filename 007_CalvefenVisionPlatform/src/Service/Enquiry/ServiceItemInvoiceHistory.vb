' Exposes a service item's invoice lines for the date range held by the base transaction history,
' fetching them on first access and caching them until InvalidateData clears the cache.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry

    <Serializable>
    Public NotInheritable Class ServiceItemInvoiceHistory
        Inherits ServiceItemTransactionHistory(Of ServiceItemInvoiceHistory)
        Implements IInvalidateViewData


#Region " Business Properties "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceItemInvoiceLineInfoList) = RegisterProperty(Of ServiceItemInvoiceLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As ServiceItemInvoiceLineInfoList
            Get
                ' Fetches only while the cached value is Nothing, using the inherited Id and date
                ' range.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceItemInvoiceLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

        Public Overrides Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' Setting Nothing forces LineList to fetch again on its next read.
            LoadProperty(_LineListProperty, Nothing)
        End Sub

    End Class

End Namespace
