' Presents a service model's order history, with its lines loaded lazily. On first read, LineList
' fetches ServiceModelOrderLineInfoList for the inherited Id, StartDate and EndDate and caches it.
' InvalidateData resets the cache, so a later read runs the query again with the current dates.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry

    <Serializable()> _
      Public NotInheritable Class ServiceModelOrderHistory
        Inherits ServiceModelTransactionHistory(Of ServiceModelOrderHistory)
        Implements IInvalidateViewData


#Region " Property Objects "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceModelOrderLineInfoList) = RegisterProperty(Of ServiceModelOrderLineInfoList)(Function(c) c.LineList)

#End Region

#Region " Constructors "

        Public Sub New()

        End Sub

#End Region

#Region " Public Properties "

        Public ReadOnly Property LineList As ServiceModelOrderLineInfoList
            Get
                ' An empty fetched list is still cached; only Nothing triggers a new fetch.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceModelOrderLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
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
            ' Clearing to Nothing is what makes the next LineList read go back to the database.
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class

End Namespace
