' Presents a service model's invoice history, with its lines loaded on first use. LineList fetches
' ServiceModelInvoiceLineInfoList for the inherited Id, StartDate and EndDate and caches it in a
' registered property. InvalidateData clears that cache, so the next read refetches using whatever
' dates are set at that time.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceModelInvoiceHistory
        Inherits ServiceModelTransactionHistory(Of ServiceModelInvoiceHistory)
        Implements IInvalidateViewData

#Region " Property Objects "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceModelInvoiceLineInfoList) = RegisterProperty(Of ServiceModelInvoiceLineInfoList)(Function(c) c.LineList)

#End Region

#Region " Constructors "

        Public Sub New()

        End Sub

#End Region

#Region " Public Properties "

        Public ReadOnly Property LineList As ServiceModelInvoiceLineInfoList
            Get
                ' Nothing means the lines were never loaded or were invalidated; an empty list is
                ' not Nothing, so it stays cached.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceModelInvoiceLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Invalidate delayload data. 
        ''' This is typically flagged when the criteria (date range) was cleared.
        ''' </summary>
        Public Overrides Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' After this reset, the next LineList read runs the stored procedure again.
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region


    End Class

End Namespace
