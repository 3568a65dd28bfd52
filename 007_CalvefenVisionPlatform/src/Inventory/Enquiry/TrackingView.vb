' Gathers what is shown for one product's tracking. Product details come from their own fetch,
' then serial and lot rows come from a single stored-procedure call that returns two result sets,
' serial rows first and lot rows second.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class TrackingView
        Inherits CalvefenReadOnlyBase(Of TrackingView)

#Region " Business Methods "

        Public Overrides ReadOnly Property Id As Integer
        Public ReadOnly Property SerialNumbers As SerialNumbersInfoList
        Public ReadOnly Property LotNumbers As LotNumbersInfoList
        Public ReadOnly Property ProductDetails As ProductDetailInfo

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Child fetch keyed on the product id, which becomes this view's Id.
        ''' </summary>
        Friend Shared Function GetObject(ByVal productId As Integer) As TrackingView
            Return DataPortal.FetchChild(Of TrackingView)(productId)
        End Function

#End Region

#Region " Data Access & Factory Hooks "

        Private Sub Child_Fetch(ByVal productId As Integer)
            _Id = productId
            ' Fetched separately, before the tracking procedure runs.
            _ProductDetails = ProductDetailInfo.GetObject(productId)

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[ic].[getTrackingView]"

                        '@ProductId int
                        .Parameters.AddWithValue("@ProductId", productId)
                    End With

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' The serial list reads until its result set is exhausted, and NextResult
                        ' then moves the same reader to the lot set. Without NextResult the lot
                        ' list would find no rows, and reversing the calls would read serial rows
                        ' as lots.
                        _SerialNumbers = SerialNumbersInfoList.GetList(dr)
                        dr.NextResult()
                        _LotNumbers = LotNumbersInfoList.GetList(dr)

                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End NameSpace
