' Loads every row of [cm].[Schedule] into a read-only list of ScheduleLookupInfo items, in the
' order the reader returns them. No placeholder entry is added, so an empty table gives an empty
' list.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Common
    ''' <summary>
    ''' Read Only List of Schedules
    ''' </summary>
    <Serializable()>
    Public Class ScheduleLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of ScheduleLookupInfoList, ScheduleLookupInfo)

#Region " Factory Methods "
        Private Sub New()
            ' prevent direct creation
        End Sub
        ''' <summary>
        ''' Called by the CSLA data portal for a fetch without criteria. IsReadOnly is cleared so
        ''' that Add is allowed, and it is set back once the reader is exhausted.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

            IsReadOnly = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4}", _
                                                     "ScheduleId", _
                                                     "Code", _
                                                     "Description", _
                                                     "IsActive", _
                                                     "[cm].[Schedule]")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' Each item copies its columns from the reader's current row, so
                            ' GetObject must be called inside the Read loop, before the reader
                            ' advances.
                            Me.Add(ScheduleLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using

            End Using
            IsReadOnly = True

        End Sub

#End Region

    End Class
End Namespace
