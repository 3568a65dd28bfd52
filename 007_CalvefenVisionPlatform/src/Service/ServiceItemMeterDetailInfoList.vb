' Loads a read-only list of meter detail rows for one service item from the expanded
' service-item-meter view, with one ServiceItemMeterDetailInfo per row. GetList runs the fetch
' through the child data portal, which calls Child_Fetch with the counter-only flag set to False,
' so that path returns every meter of the item. GetCounterMeters passes counter-meter lookups to
' MeterLookupInfoList.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service
<Serializable>
Public NotInheritable Class ServiceItemMeterDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceItemMeterDetailInfoList, ServiceItemMeterDetailInfo)

    Public Function GetCounterMeters(ServiceItemId As Integer) As MeterLookupInfoList
        Return MeterLookupInfoList.GetCounterMeterList(ServiceItemId)
    End Function

#Region "Factory Methods"
    Friend Shared Function GetList(ServiceItemId As Integer) As ServiceItemMeterDetailInfoList
        Return DataPortal.FetchChild(Of ServiceItemMeterDetailInfoList)(ServiceItemId, False)
    End Function
#End Region

#Region "Data Access"
    ''' <summary>
    ''' The list is unlocked and change notifications are muted while rows are added, and both are
    ''' restored at the end; while the list is still read-only, Add would be refused.
    ''' </summary>
    Private Sub Child_Fetch(ServiceItemId As Integer, CounterMetersOnly As Boolean)
        Me.IsReadOnly = False
        RaiseListChangedEvents = False

        Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = CompanyManager.Connection.CreateCommand
                command.CommandType = CommandType.Text
                ' With the flag set, rows are further limited to the Counter meter type. The view
                ' and column names are fixed literals, and only the values are sent as parameters.
                If CounterMetersOnly Then
                    command.CommandText = String.Format("SELECT * 
                                FROM {0} 
                                WHERE {1} = @Id 
                                  AND {2} = @MeterTypeId", "[sv].[ServiceItemMeterExpanded]", "ServiceItemId", "MeterTypeId")
                Else
                    command.CommandText = String.Format("SELECT * 
                                FROM {0} 
                                WHERE {1} = @Id", "[sv].[ServiceItemMeterExpanded]", "ServiceItemId")
                End If

                command.Parameters.AddWithValue("@Id", ServiceItemId)
                command.Parameters.AddWithValue("@MeterTypeId", Convert.ToInt32(Core.Enumerations.Service.MeterType.Counter))
                Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                    While dr.Read
                        Me.Add(ServiceItemMeterDetailInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

        Me.IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
#End Region

End Class
End Namespace
