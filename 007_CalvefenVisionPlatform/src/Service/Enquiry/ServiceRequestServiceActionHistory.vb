' Holds the service action history of one service request as two lists, headers and lines. Each
' list is fetched on first read using the inherited Id, StartDate and EndDate, and then cached.
' InvalidateData drops both caches so the next read of either property queries again.
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceRequestServiceActionHistory
        Inherits ServiceRequestTransactionHistory(Of ServiceRequestServiceActionHistory)
        Implements IInvalidateViewData

#Region " Properties "

        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of ServiceRequestServiceActionHeaderInfoList) = RegisterProperty(Of ServiceRequestServiceActionHeaderInfoList)(Function(c) c.HeaderList)
        Public ReadOnly Property HeaderList() As ServiceRequestServiceActionHeaderInfoList
            Get

                ' Nothing means the list is not yet loaded or was cleared by InvalidateData. The
                ' list is fetched once here, and later reads return the cached instance.
                If ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, ServiceRequestServiceActionHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If

                Return GetProperty(_HeaderListProperty)

            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceRequestServiceActionLineInfoList) = RegisterProperty(Of ServiceRequestServiceActionLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As ServiceRequestServiceActionLineInfoList
            Get

                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceRequestServiceActionLineInfoList.GetList(Id, StartDate, EndDate))
                End If

                Return GetProperty(_LineListProperty)

            End Get
        End Property

#End Region

#Region " Constructors "

        Public Sub New()

        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Does not refetch. It only resets both lists to Nothing, so the lazy getters reload them
        ''' with the current Id and dates on their next read.
        ''' </summary>
        Public Overrides Sub InvalidateData()

            LoadProperty(_HeaderListProperty, Nothing)
            LoadProperty(_LineListProperty, Nothing)

        End Sub

#End Region

    End Class

End Namespace
