' Represents a supplier's purchase delivery history as two lists, headers and lines. Both are
' filtered by the Id, StartDate and EndDate inherited from PurchaseTransactionHistory. The fetch
' only sets the id and a default date range. Each list is queried the first time its property is
' read and is then cached. InvalidateData clears both lists, so the next read queries again with
' the values current at that time.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

    <Serializable()> _
    Public Class PurchaseDeliveryHistory
        Inherits PurchaseTransactionHistory(Of PurchaseDeliveryHistory)

#Region " Properties "
        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of PurchaseDeliveryHeaderInfoList) = RegisterProperty(Of PurchaseDeliveryHeaderInfoList)(GetType(PurchaseDeliveryHistory), New PropertyInfo(Of PurchaseDeliveryHeaderInfoList)("HeaderList"))
        Public ReadOnly Property HeaderList() As PurchaseDeliveryHeaderInfoList
            Get
                ' Loads the list when the field has never been set or has been cleared to Nothing
                ' by InvalidateData. Id is passed as the supplier id.
                If Not FieldManager.FieldExists(_HeaderListProperty) OrElse ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, _
                                  PurchaseDeliveryHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If
                ' GetProperty rather than ReadProperty, so that CSLA's read authorization applies
                ' to the returned list.
                Return GetProperty(_HeaderListProperty)

            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of PurchaseDeliveryLineInfoList) = RegisterProperty(Of PurchaseDeliveryLineInfoList)(GetType(PurchaseDeliveryHistory), New PropertyInfo(Of PurchaseDeliveryLineInfoList)("LineList"))
        Public ReadOnly Property LineList() As PurchaseDeliveryLineInfoList
            Get
                ' Same lazy load as HeaderList, with the same id and dates, so the two lists cover
                ' the same period.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, _
                                      PurchaseDeliveryLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property
#End Region

#Region " Constructors & Factory Methods "
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "
        ''' <summary>
        ''' criteria.Value becomes the Id that both lists use as the supplier id. Neither list is
        ''' queried here.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PurchaseDeliveryHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            ' The range defaults to last month, and its rules are checked so that the validation
            ' state matches this default before the object is returned.
            LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty)
        End Sub
#End Region

#Region " Framework Overrides "
        Public Overrides Sub InvalidateData()
            ' Setting the fields to Nothing makes the getters' Is Nothing test reload them on the
            ' next read.
            LoadProperty(Of PurchaseDeliveryHeaderInfoList)(_HeaderListProperty, Nothing)
            LoadProperty(Of PurchaseDeliveryLineInfoList)(_LineListProperty, Nothing)

        End Sub


#End Region


    End Class
End Namespace
