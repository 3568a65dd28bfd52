Imports Csla
Imports Csla.Server.Hosts
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin

Namespace FixedAssets

    <Serializable()>
    Public NotInheritable Class MaintenanceTypeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of MaintenanceTypeLookupInfoList, MaintenanceTypeLookupInfo)

#Region " Business Methods "

        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The parameterless fetch forwards a criteria holding Nothing, which the overload below
        ''' reads as "no date filter" and so loads every maintenance type.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of MaintenanceTypeLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MaintenanceTypeLookupInfoList, Date?))
            ' While rows are added, the list is opened for writing and ListChanged events are
            ' muted, so no Add is refused and none raises its own event; both settings are
            ' restored after the reader is drained.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT *
                              FROM {0}", "[fa].[MaintenanceType]")

                    ' With a date, only rows whose LastModifiedOn is on or after it are returned.
                    ' For example, a value of 1 March yields rows changed that day or later; with
                    ' no date the whole table is read.
                    If criteria.Value.HasValue Then
                        cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' Each row becomes one child, built from the reader's current
                            ' position.
                            Me.Add(MaintenanceTypeLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
