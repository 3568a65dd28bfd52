' Loads the read-only delivery history lines for one service model over a date range. GetList
' packs the id and both dates into a ServiceModelTransactionViewCriteria and hands it to the data
' portal, which then calls DataPortal_Fetch. That method runs a stored procedure and adds one
' child object per returned row, passing the reader positioned on that row together with the row's
' TransactionType.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceModelDeliveryLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelDeliveryLineInfoList, ServiceModelDeliveryLineInfo)

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetList(ServiceModelId As Integer, startDate As DateTime, endDate As DateTime) As ServiceModelDeliveryLineInfoList
            Return DataPortal.Fetch(Of ServiceModelDeliveryLineInfoList)(New ServiceModelTransactionViewCriteria(ServiceModelId, startDate, endDate))
        End Function

#End Region

#Region " Data Access - Fetch"

        Private Overloads Sub DataPortal_Fetch(criteria As ServiceModelTransactionViewCriteria)

            ' The list must be unlocked to accept Add calls, and change events are muted so bound
            ' views get no per-row notifications during the load.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceModelDeliveryHistory]"

                    cmd.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' The child reads only the row the reader is on; only this loop
                            ' advances the reader.
                            Me.Add(ServiceModelDeliveryLineInfo.GetObject(edr, edr.GetEnum(Of Enumerations.TransactionType)("TransactionType")))
                        End While
                    End Using
                End Using
            End Using

            ' These lines run only after every row has been added, and they leave the list locked
            ' against further changes.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
