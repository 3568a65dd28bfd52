' Service-model enquiry whose service item lines load lazily from ServiceModelServiceItemInfoList,
' using the model's Id and the inherited date range.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry
    ''' <summary>
    ''' Represents the service items within a service model
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public NotInheritable Class ServiceModelServiceItems
        Inherits ServiceModelTransactionHistory(Of ServiceModelServiceItems)


        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceModelServiceItemInfoList) = RegisterProperty(Of ServiceModelServiceItemInfoList)(New PropertyInfo(Of ServiceModelServiceItemInfoList)("LineList"))
        Public ReadOnly Property LineList As ServiceModelServiceItemInfoList
            Get
                ' Reloads when the field was never set or InvalidateData cleared it, using the
                ' current Id, StartDate and EndDate.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceModelServiceItemInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Private Sub New()
            ' Both the constructor and DataPortal_Create set LastYear, so either creation path
            ' starts with that range.
            LoadProperty(_DateRangeProperty, DateChoice.LastYear)
        End Sub


        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_DateRangeProperty, DateChoice.LastYear)
            MyBase.DataPortal_Create()
        End Sub

        Public Overrides Sub InvalidateData()
            ' Clearing to Nothing makes the next LineList read fetch again; the base fetch calls
            ' this after setting Id.
            LoadProperty(_LineListProperty, CType(Nothing, ServiceModelServiceItemInfoList))
        End Sub
    End Class
End Namespace
