Imports System
Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient

Namespace Service.Enquiry

    ''' <summary>
    ''' Read-only enquiry over the saved transaction lines of one service model. The list is fetched
    ''' with the Id, StartDate and EndDate that are current at its first read.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelSavedTransactionHistory
        Inherits ServiceModelTransactionHistory(Of ServiceModelSavedTransactionHistory)

#Region " Business Properties "

        ''' <summary>
        ''' Gets the list of saved transactions against this ServiceModel after the history date
        ''' </summary>
        Public ReadOnly Property LineList() As ServiceModelSavedTransactionLineInfoList
            Get
                ' Nothing means not yet loaded or cleared by InvalidateData. Either way the list
                ' is refetched for the current range.
                If Not FieldManager.FieldExists(_LineListProperty) _
                OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceModelSavedTransactionLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceModelSavedTransactionLineInfoList) = RegisterProperty(Of ServiceModelSavedTransactionLineInfoList)(Function(c) c.LineList)


#End Region

#Region " Constructor "
        ''' <summary>
        ''' Creates an instance of the object
        ''' </summary>
        Private Sub New()
            ' Starts every instance on the LastYear range.
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastYear)
        End Sub

#End Region

#Region " Csla "

        Protected Overrides Sub DataPortal_Create()
            ' Set before MyBase.DataPortal_Create so the range is already in place when the base
            ' creation runs.
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastYear)
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Invalidate Data "

        ''' <summary>
        ''' Invalidates data loaded based on the current start and end dates or serialized from the client
        ''' </summary>
        Public Overrides Sub InvalidateData()
            ' Clearing to Nothing makes the next LineList read fetch again instead of returning
            ' lines for the old dates.
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class

End Namespace
