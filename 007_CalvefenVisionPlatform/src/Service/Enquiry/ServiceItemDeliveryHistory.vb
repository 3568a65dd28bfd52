' Exposes a service item's delivery lines for the date range held by the base transaction history.
' The lines are fetched on first access and kept, and InvalidateData discards them so the next
' access fetches again.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry

    <Serializable>
    Public NotInheritable Class ServiceItemDeliveryHistory
        Inherits ServiceItemTransactionHistory(Of ServiceItemDeliveryHistory)
        Implements IInvalidateViewData


#Region " Business Properties "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceItemDeliveryLineInfoList) = RegisterProperty(Of ServiceItemDeliveryLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As ServiceItemDeliveryLineInfoList
            Get
                ' Fetches only while the cached value is Nothing, using the base class's Id,
                ' StartDate and EndDate.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceItemDeliveryLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

        Public Overrides Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' Resetting to Nothing is what makes the next LineList read go back to the database.
            LoadProperty(_LineListProperty, Nothing)
        End Sub

    End Class

End Namespace
