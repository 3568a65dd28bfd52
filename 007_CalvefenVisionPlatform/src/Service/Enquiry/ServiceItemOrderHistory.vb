' Exposes a service item's order lines for its Id and date range as a lazily fetched, cached list.
' LineList fetches ServiceItemOrderLineInfoList on first read and keeps it, and InvalidateData
' drops it so the next read queries the database again.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceItemOrderHistory
        Inherits ServiceItemTransactionHistory(Of ServiceItemOrderHistory)
        Implements IInvalidateViewData

#Region " Properties "

        Private Shared ReadOnly _LineListProperty As Csla.PropertyInfo(Of ServiceItemOrderLineInfoList) = RegisterProperty(Of ServiceItemOrderLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As ServiceItemOrderLineInfoList
            Get
                ' ReadProperty checks the cache without Csla's read authorization. Id, StartDate
                ' and EndDate are used only at fetch time, so later changes are ignored until
                ' InvalidateData clears the list.
                If ReadProperty(_LineListProperty) Is Nothing Then LoadProperty(_LineListProperty, ServiceItemOrderLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region "Methods"
#Region " Methods "

        ''' <summary>
        ''' Lightnight Transaction View data should not be stored
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region
#End Region

    End Class

End Namespace
