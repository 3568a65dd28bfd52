' Loads the movement history rows for one id and date range into a read-only list of
' MovementLineInfo. GetList packs its arguments into a private criteria object and calls the data
' portal, which runs DataPortal_Fetch. That method picks one of two stored procedures by the
' StructuredProduct flag and adds one child per reader row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry

	<Serializable()> _
Public Class MovementLineInfoList 
  inherits CalvefenReadOnlyListBase(of MovementLineInfoList, MovementLineInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

 Private Sub New()
    ' prevent direct creation
  End Sub

  Friend Shared Function GetList(ByVal AccountId as Integer ,
              ByVal StartDate as Date,
              ByVal EndDate as Date,
              Optional ByVal StructuredProduct As Boolean = False) _
    As MovementLineInfoList

      Return DataPortal.Fetch(of MovementLineInfoList)(new ProductTransactionViewCriteria(StartDate, EndDate, AccountId, StructuredProduct))

  End Function

#End Region

#Region " Data Access "

  <Serializable()> _
  Private class ProductTransactionViewCriteria
    Inherits Csla.CriteriaBase
    
    Private _startDate As Date
    Public ReadOnly Property StartDate As Date
		  Get
        Return _startDate
		  End Get
	  End Property

    Private _endDate As Date
    Public ReadOnly Property EndDate As Date
      Get
        Return _endDate
      End Get
    End Property

    Private _productId As Integer
    Public ReadOnly Property ProductId As Integer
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


    Public Sub New(ByVal startDate As Date, endDate As Date, ByVal productId As Integer, Optional ByVal StructuredProduct As Boolean = False)
      _startDate = startDate
      _endDate = endDate
      _productId = productId
      _StructuredProduct = StructuredProduct
    End Sub
  End Class


  ''' <summary>
  ''' The list is unlocked and its change events muted while rows are added, so each Add doesn't
  ''' raise ListChanged; both settings are restored after the connection is closed.
  ''' </summary>
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)

	IsReadOnly = False
	RaiseListChangedEvents = false
			Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
				Using cm As SqlClient.SqlCommand = mgr.Connection.CreateCommand

					cm.CommandType = CommandType.StoredProcedure
					' True selects the structured procedure; both procedures receive the same
					' three parameters.
					If criteria.StructuredProduct Then
						cm.CommandText = "[ic].[getMovementHistoryStructured]"
					Else
						cm.CommandText = "[ic].[getMovementHistory]"
					End If

          cm.Parameters.AddWithValue("@ProductId", criteria.ProductId)
          cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)


					' Each Read moves to the next row before GetObject copies it, so an empty
					' result leaves the list empty.
					Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
						While dr.Read
							Me.Add(MovementLineInfo.GetObject(dr))
						End While
					End Using
          End Using

      End Using

	IsReadOnly = True
	RaiseListChangedEvents = true

  End Sub
#End Region
End Class

End Namespace
