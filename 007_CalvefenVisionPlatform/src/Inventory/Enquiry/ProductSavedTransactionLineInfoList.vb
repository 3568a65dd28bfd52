' Loads the saved transaction lines of one product between two dates as a read-only list. GetList
' packs its arguments into a private criteria object, and the data portal passes that object to
' DataPortal_Fetch. DataPortal_Fetch runs one of two stored procedures, chosen by the
' StructuredProduct flag, and turns each returned row into a line through
' ProductSavedTransactionLineInfo.GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.Enquiry

  <Serializable()>
  Public Class ProductSavedTransactionLineInfoList
    Inherits CalvefenReadOnlyListBase(Of ProductSavedTransactionLineInfoList, ProductSavedTransactionLineInfo)

#Region " Constructors "

    Private Sub New()
      ' Prevent direct creation
    End Sub

#End Region

#Region " Factory Methods "

#Region " PartyTransactionSummaryList "

    Friend Shared Function GetList(ProductId As Integer, startDate As DateTime, endDate As DateTime, Optional StructuredProduct As Boolean = False) As ProductSavedTransactionLineInfoList

      ' The criteria constructor takes the two dates first and the product id third, unlike
      ' GetList's order, so the arguments must be passed in this sequence.
      Return DataPortal.Fetch(Of ProductSavedTransactionLineInfoList)(New ProductSavedTransactionLineInfoList.ProductTransactionViewCriteria(startDate, endDate, ProductId, StructuredProduct))

    End Function

#End Region

#End Region

#Region " Data Access "

    <Serializable()>
    Private Class ProductTransactionViewCriteria
      Inherits CriteriaBase

      Private _startDate As DateTime
      Public ReadOnly Property StartDate() As DateTime
        Get
          Return _startDate
        End Get
      End Property

      Private _endDate As DateTime
      Public ReadOnly Property EndDate() As DateTime
        Get
          Return _endDate
        End Get
      End Property

      Private _productId As Integer
      Public ReadOnly Property ProductId() As Integer
        Get
          Return _productId
        End Get
      End Property

      Private _StructuredProduct As Boolean
      Public ReadOnly Property StructuredProduct() As Boolean
        Get
          Return _StructuredProduct
        End Get
      End Property

      Public Sub New(startDate As DateTime, endDate As DateTime, ProductId As Integer, Optional StructuredProduct As Boolean = False)
        _startDate = startDate
        _endDate = endDate
        _productId = ProductId
        _StructuredProduct = StructuredProduct
      End Sub

    End Class

#Region "Data Access"

    Private Sub DataPortal_Fetch(criteria As ProductTransactionViewCriteria)

      ' The list is unlocked so that Add works, and list-change events are suppressed while rows
      ' load. Both settings are restored once the reader is drained.
      IsReadOnly = False
      RaiseListChangedEvents = False
      Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand

          cm.CommandType = CommandType.StoredProcedure
          ' Both procedures take the same dates and differ only in their name and id parameter.
          ' For example, GetList(17, start, end, True) calls
          ' getStructuredProductSavedTransactionLines with @StructuredProductId 17.
          If criteria.StructuredProduct Then
            cm.CommandText = "[ic].[getStructuredProductSavedTransactionLines]"
            cm.Parameters.AddWithValue("@StructuredProductId", criteria.ProductId)
            cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
            cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)
          Else
            cm.CommandText = "[ic].[getProductSavedTransactionLines]"
            cm.Parameters.AddWithValue("@ProductId", criteria.ProductId)
            cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
            cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)
          End If

          'Retrieve the saved transactions
          Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
            ' Each Read moves to the next row before GetObject consumes it. If no rows come back,
            ' the list stays empty.
            While dr.Read
              Me.Add(ProductSavedTransactionLineInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using
      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

#End Region

  End Class

End Namespace
