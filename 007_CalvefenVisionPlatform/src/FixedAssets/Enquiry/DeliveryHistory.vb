' Adds a delivery and return line list to the fixed-asset transaction history. The list is fetched
' lazily for the history's StartDate, EndDate and Id, and it is cached until InvalidateData clears
' it.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets.Enquiry
<Serializable()>
Public Class DeliveryHistory
    Inherits FixedAssetTransactionHistory(Of DeliveryHistory)
    Implements Platform.Enquiry.IInvalidateViewData


    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of DeliveryLineInfoList) = RegisterProperty(Of DeliveryLineInfoList)(Function(c) c.LineList)
    Public ReadOnly Property LineList() As DeliveryLineInfoList
        Get
            ' Nothing means the list has never been fetched or has been invalidated. The next read
            ' then refetches it using the current date range.
            If ReadProperty(_LineListProperty) Is Nothing Then
                LoadProperty(_LineListProperty, DeliveryLineInfoList.GetList(Me.StartDate, Me.EndDate, Me.Id))
            End If
            Return GetProperty(_LineListProperty)
        End Get
    End Property

    ''' <summary>
    ''' Clears the cached list without fetching, so the database is queried only on the next read of
    ''' LineList.
    ''' </summary>
    Public Overrides Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
        LoadProperty(_LineListProperty, Nothing)
    End Sub

End Class


End Namespace
