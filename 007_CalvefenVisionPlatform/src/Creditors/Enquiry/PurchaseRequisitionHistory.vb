' Supplies a supplier's requisition history for a date range as a header list and a line list.
' Each list is fetched lazily on its first read, using the inherited Id, StartDate and EndDate.
' InvalidateData drops both cached lists, so the next read fetches them again with whatever values
' those inherited properties then hold.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.BusinessBases

Namespace Creditors.Enquiry
    <Serializable()> _
    Public Class PurchaseRequisitionHistory
        Inherits PurchaseTransactionHistory(Of PurchaseRequisitionHistory)

#Region " Business Properties "

#Region " HeaderList Property "

        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of PurchaseRequisitionHeaderInfoList) = RegisterProperty(Of PurchaseRequisitionHeaderInfoList)(Function(c) c.HeaderList)
        ''' <summary>
        ''' Gets the HeaderList property
        ''' </summary>
        Public ReadOnly Property HeaderList() As PurchaseRequisitionHeaderInfoList
            Get
                ' ReadProperty skips the authorization check, so the cache test runs even where
                ' GetProperty's check would stop the read. Me.Id is passed as the supplier id.
                If ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, PurchaseRequisitionHeaderInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If

                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

#End Region

#Region " LineList Property "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of PurchaseRequisitionLineInfoList) = RegisterProperty(Of PurchaseRequisitionLineInfoList)(Function(c) c.LineList)
        ''' <summary>
        ''' Gets the LineList property
        ''' </summary>
        Public ReadOnly Property LineList() As PurchaseRequisitionLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    ' Fetched independently of HeaderList, so each list makes its own database
                    ' call and reflects the date range in force when it was first read.
                    LoadProperty(_LineListProperty, PurchaseRequisitionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If

                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region


#End Region

#Region " Business Rules "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Creates a new instance of the <see cref="PurchaseRequisitionHistory"></see> object class.
        ''' </summary>
        Public Sub New()
            ' must use factory methods
        End Sub

#End Region

        Public Overrides Sub InvalidateData()
            ' Casting Nothing to the list type keeps the call on the typed LoadProperty overload.
            ' Both lists are cleared together, so neither keeps data from an earlier range.
            LoadProperty(_HeaderListProperty, CType(Nothing, PurchaseRequisitionHeaderInfoList))
            LoadProperty(_LineListProperty, CType(Nothing, PurchaseRequisitionLineInfoList))
        End Sub

    End Class

End Namespace
