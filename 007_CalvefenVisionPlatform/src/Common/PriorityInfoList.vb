' Loads [cm].[Priority] rows into a read-only list of PriorityInfo children. It reads either the
' whole table or only the rows changed since a given date. The parameterless fetch passes a null
' date to the criteria overload. That overload builds the SQL, reads each row and adds one child
' per row.
Imports System
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Linq

Namespace Common

    <Serializable()> _
    Public NotInheritable Class PriorityInfoList
        Inherits CalvefenReadOnlyListBase(Of PriorityInfoList, PriorityInfo)

#Region " Constructor "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region


#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New Csla.SingleCriteria(Of PriorityLookupInfoList, Date?)(Nothing))
        End Sub

        'http://groups.google.com/group/csla-net/browse_thread/thread/18639de93c31dc5c

        Private Overloads Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of PriorityLookupInfoList, Date?))

            ' The list is unlocked and change notifications are muted while rows are added. Both
            ' are restored at the end, so consumers see one finished, read-only list rather than
            ' an event per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using context = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = context.Connection.CreateCommand()

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} ",
                                                        "[cm].[Priority]")

                    ' With a date, only rows whose LastModifiedOn is on or after it are returned;
                    ' for example, a date one hour back yields just the rows touched in that hour.
                    ' With Nothing, the whole table is read.
                    If criteria.Value.HasValue = True Then

                        command.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate",
                                                             "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using ExtendedSafeDataReader As New ExtendedSafeDataReader(command.ExecuteReader)

                        While ExtendedSafeDataReader.Read
                            Me.Add(PriorityInfo.GetObject(ExtendedSafeDataReader))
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
