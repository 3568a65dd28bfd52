Imports System
Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry

    ''' <summary>
    ''' Enquiry over the service action headers and lines of one service model and date range. Each
    ''' list loads separately on its first read, so reading one does not fetch the other.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelServiceActionHistory
        Inherits ServiceModelTransactionHistory(Of ServiceModelServiceActionHistory)
        Implements IInvalidateViewData


#Region " Business Properties "

        ''' <summary>
        ''' Gets the header list
        ''' </summary>
        Public ReadOnly Property HeaderList() As ServiceModelServiceActionHeaderInfoList
            Get
                ' Nothing means not yet loaded or cleared by InvalidateData. The fetch then uses
                ' the current Id and date range.
                If ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, ServiceModelServiceActionHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property
        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of ServiceModelServiceActionHeaderInfoList) = RegisterProperty(Of ServiceModelServiceActionHeaderInfoList)(Function(c) c.HeaderList)

        ''' <summary>
        ''' Gets the list of service action lines against this service model for the date range
        ''' </summary>
        Public ReadOnly Property LineList() As ServiceModelServiceActionLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceModelServiceActionLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceModelServiceActionLineInfoList) = RegisterProperty(Of ServiceModelServiceActionLineInfoList)(Function(c) c.LineList)


#End Region

#Region " Constructor "

        ''' <summary>
        ''' Creates an instance of the object
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region " Invalidate Data "

        ''' <summary>
        ''' Invalidates data loaded based on the current start and end dates or serialized from the client
        ''' </summary>
        Public Overrides Sub InvalidateData()
            ' Both lists are cleared so that neither returns rows for the old dates. Each is
            ' refetched on its next read.
            LoadProperty(_HeaderListProperty, Nothing)
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class

End Namespace
