' Holds a service item's service action history for a date range, using the Id, StartDate and
' EndDate this class inherits. It fetches the header and line lists lazily on first read and
' discards both when the view's data is invalidated.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceItemServiceActionHistory
        Inherits ServiceItemTransactionHistory(Of ServiceItemServiceActionHistory)
        Implements IInvalidateViewData

#Region "Core"

#Region "Declarations"

        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of ServiceItemServiceActionHeaderInfoList) = RegisterProperty(Of ServiceItemServiceActionHeaderInfoList)(Function(c) c.HeaderList)
        Public ReadOnly Property HeaderList As ServiceItemServiceActionHeaderInfoList
            Get
                ' The first read fetches headers with the current Id, StartDate and EndDate and
                ' caches them. Later reads return the cached list even if those values change,
                ' until InvalidateData clears it.
                If ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, ServiceItemServiceActionHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceItemServiceActionLineInfoList) = RegisterProperty(Of ServiceItemServiceActionLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As ServiceItemServiceActionLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceItemServiceActionLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#End Region

#Region "IInvalidatedViewData"

        ''' <summary>
        ''' Clearing both cached lists makes the next HeaderList or LineList read run a new fetch,
        ''' so both lists reflect the same current data.
        ''' </summary>
        Public Overrides Sub InvalidateData()
            LoadProperty(_HeaderListProperty, Nothing)
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region


    End Class

End Namespace
