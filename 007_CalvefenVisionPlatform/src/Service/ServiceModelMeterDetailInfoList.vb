' Loads a read-only child list of meter detail rows for one service model from the expanded meter
' view. GetList is the entry point, and CSLA's data portal sends its integer to Child_Fetch.
' Child_Fetch filters on ServiceModelId through a parameter and turns each row into a
' ServiceModelMeterDetailInfo.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    ''' <summary>
    ''' System table for Service Model Meter Detail Info
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelMeterDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelMeterDetailInfoList, ServiceModelMeterDetailInfo)

#Region " Authorization Rules "


#End Region

#Region " Factory Methods "


#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a list of table objects.
        ''' </summary>
        ''' <param name="ServiceModelId">Service Model Id</param>
        Friend Shared Function GetList(ByVal ServiceModelId As Integer) As ServiceModelMeterDetailInfoList
            ' As a child fetch, this calls Child_Fetch with the same id in the caller's context.
            Return DataPortal.FetchChild(Of ServiceModelMeterDetailInfoList)(ServiceModelId)
        End Function


        Private Sub Child_Fetch(ByVal ServiceModelId As Integer)

            ' The list is unlocked so Add works, and row-by-row change events are paused until the
            ' lock is restored below.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using mgr = ConnectionManager.GetCompanyManager( _
                                                    ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Only the fixed view and column names are formatted into the SQL text. The id
                    ' itself is sent through @Id.
                    cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", _
                                                    "[sv].[ServiceModelMeterExpanded]", _
                                                    "ServiceModelId")
                    cmd.Parameters.AddWithValue("@Id", ServiceModelId)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read()
                            Me.Add(ServiceModelMeterDetailInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
