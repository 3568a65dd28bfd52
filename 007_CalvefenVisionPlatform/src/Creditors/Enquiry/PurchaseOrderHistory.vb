' Holds a supplier's purchase order history and exposes a header list and a line list. Each list
' is fetched on first access using the Id, StartDate and EndDate held by the base class.
' InvalidateData drops both lists, so the next read fetches them again.
Imports Csla

Namespace Creditors.Enquiry
    <Serializable()> Public Class PurchaseOrderHistory
        Inherits PurchaseTransactionHistory(Of PurchaseOrderHistory)

        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of PurchaseOrderHeaderInfoList) = RegisterProperty(Of PurchaseOrderHeaderInfoList)(Function(c) c.HeaderList)
        Public ReadOnly Property HeaderList As PurchaseOrderHeaderInfoList
            Get
                ' ReadProperty looks at the stored value without the authorization check that
                ' GetProperty applies. Id is passed to GetList as the supplier id.
                If ReadProperty(_HeaderListProperty) Is Nothing Then LoadProperty(_HeaderListProperty, PurchaseOrderHeaderInfoList.GetList(Id, StartDate, EndDate))
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of PurchaseOrderLineInfoList) = RegisterProperty(Of PurchaseOrderLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As PurchaseOrderLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then LoadProperty(_LineListProperty, PurchaseOrderLineInfoList.GetList(Id, StartDate, EndDate))
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Public Sub New()
        End Sub

#Region "Data Management"


        ''' <summary>
        ''' Calling this after Id or the date range changes makes the next read of either list
        ''' reflect the new values.
        ''' </summary>
        Public Overrides Sub InvalidateData()
            LoadProperty(_HeaderListProperty, Nothing)
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class
End Namespace
