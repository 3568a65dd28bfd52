' Holds a service item's saved transaction history, with its date range defaulting to the last
' year and its lines loaded on demand by ServiceItemSavedTransactionLineInfoList.GetList using the
' history's Id and dates. InvalidateData empties the cached list so that LineList queries again.
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace Service.Enquiry

    ''' <summary>
    ''' Represents the saved transaction history of a single ServiceItem
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceItemSavedTransactionHistory
        Inherits ServiceItemTransactionHistory(Of ServiceItemSavedTransactionHistory)

#Region " Properties "

        ''' <summary>
        ''' Registered under the explicit name "LineList", which must stay in step with the
        ''' property's name.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceItemSavedTransactionLineInfoList) = _
            RegisterProperty(GetType(ServiceItemSavedTransactionHistory), _
            New PropertyInfo(Of ServiceItemSavedTransactionLineInfoList)("LineList"))
        Public ReadOnly Property LineList() As ServiceItemSavedTransactionLineInfoList
            Get
                ' FieldExists is tested first and OrElse stops there, so ReadProperty runs only
                ' for a field that has already been created.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse Me.ReadProperty(_LineListProperty) Is Nothing Then
                    Me.LoadProperty(_LineListProperty, ServiceItemSavedTransactionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return Me.GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Business Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The constructor and DataPortal_Create both set the LastYear default, the latter before
        ''' the base create logic runs.
        ''' </summary>
        Private Sub New()
            MyBase.LoadProperty(_DateRangeProperty, DateChoice.LastYear)
        End Sub

        Protected Overrides Sub DataPortal_Create()

            Me.LoadProperty(_DateRangeProperty, DateChoice.LastYear)

            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Clearing the field makes the next LineList read fetch a fresh list.
        ''' </summary>
        Public Overrides Sub InvalidateData()

            LoadProperty(_LineListProperty, CType(Nothing, ServiceItemSavedTransactionLineInfoList))

        End Sub


#End Region

    End Class

End Namespace
