Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Inventory.Transaction

    <Serializable()> _
    Public Class BatchNumberInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of BatchNumberInfoList, BatchNumberInfo)

#Region " Factory Methods "

        Private Sub New()
        End Sub

#If Not Silverlight Then
        ''' <summary>
        ''' Factory Method to return batch number objects from database.
        ''' </summary>
        Public Shared Function GetList(ByVal dateFrom As Date) As BatchNumberInfoList

            Return DataPortal.FetchChild(Of BatchNumberInfoList)(dateFrom)

        End Function

        Private Sub Child_Fetch(ByVal dateFrom As DateTime)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Only a lower bound is applied, so all rows whose TransactionDate is on
                    ' or after dateFrom are returned. For example, a dateFrom at midnight
                    ' matches every row from that date on, whatever its time.
                    cmd.CommandText = String.Format("SELECT DISTINCT {0} FROM {1} where {2} >= @DateFrom", "BatchNo", "[trn].[PostIC]", "TransactionDate")
                    cmd.Parameters.AddWithValue("@DateFrom", dateFrom)


                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(BatchNumberInfo.GetObject(edr))

                        End While

                    End Using

                End Using

            End Using

            ' An empty result still yields one entry with batch number 0, so the list is never
            ' empty and 0 marks the no-batch case.
            If Me.Count < 1 Then Me.Add(BatchNumberInfo.NewObject(0))

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub


#End If
#End Region

    End Class

End Namespace
