' Adds a requisition line list to a service request transaction history, loading it on first read
' for the history's Id and date range and dropping it on invalidation so the next read fetches it
' again.
Imports Csla

Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceRequestRequisitionHistory
        Inherits ServiceRequestTransactionHistory(Of ServiceRequestRequisitionHistory)
        Implements Vision.Platform.Enquiry.IInvalidateViewData

#Region " Business Methods "

#Region " Properties "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceRequestRequisitionLineInfoList) =
            RegisterProperty(Of ServiceRequestRequisitionLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As ServiceRequestRequisitionLineInfoList
            Get
                ' Nothing means the list has never been loaded or was cleared by InvalidateData.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceRequestRequisitionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Methods "

        Public Overrides Sub InvalidateData() Implements Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData
            ' Clearing instead of reloading defers the fetch until LineList is next read, which
            ' then uses the Id and dates current at that moment.
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

#End Region

    End Class

End Namespace
