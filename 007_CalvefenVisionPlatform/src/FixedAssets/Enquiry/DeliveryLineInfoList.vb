' Read-only list of purchase delivery and return lines for one fixed asset within a date range. It
' loads through the data portal from a single stored procedure that returns two result sets. Rows
' in the first set are tagged PurchaseDelivery and rows in the second set PurchaseReturn, so the
' list holds all deliveries before any returns.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace FixedAssets.Enquiry

<Serializable()>
Public Class DeliveryLineInfoList
    Inherits CalvefenReadOnlyListBase(Of DeliveryLineInfoList, DeliveryLineInfo)

#Region "Constructor"

    ''' <summary>
    ''' Private, so instances come only from GetList through the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Factory Methods"

    Friend Shared Function GetList(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal fixedAssetId As Integer) As DeliveryLineInfoList
        Return DataPortal.Fetch(Of DeliveryLineInfoList)(New FixedAssetTransactionViewCriteria(startDate, endDate, fixedAssetId))
    End Function

#End Region


#Region "Data Access"

    ''' <summary>
    ''' The list is opened for writing and change notifications are muted while rows are added. Both
    ''' settings are restored once the reader and connection have been disposed.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FixedAssetTransactionViewCriteria)
        IsReadOnly = False
        RaiseListChangedEvents = False
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[fa].[getFixedAssetDeliveryLines]"
                cmd.Parameters.AddWithValue("@FixedAssetId", criteria.FixedAssetId)
                cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)

                    'Deliveries
                    While dr.Read
                        Me.Add(DeliveryLineInfo.GetObject(dr, TransactionType.PurchaseDelivery))
                    End While
                    ' Moves to the second result set. The procedure must return the delivery rows
                    ' first, or each row would get the wrong transaction type.
                    dr.NextResult()


                    'Returns
                    While dr.Read
                        Me.Add(DeliveryLineInfo.GetObject(dr, TransactionType.PurchaseReturn))
                    End While

                End Using

            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region


End Class
End Namespace
