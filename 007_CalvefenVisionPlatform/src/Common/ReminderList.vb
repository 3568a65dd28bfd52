' Editable list of the current user's incomplete reminders that are due, across every reminder
' type the user may access. DataPortal_Fetch filters the expanded reminder view and keeps only
' rows whose type passes Reminder.CanAccess. DataPortal_Update saves inside a transaction: it
' deletes removed items first, then pushes each remaining child through the child data portal.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Security

Namespace Common

    ''' <summary>
    ''' A list of reminder objects
    ''' </summary>
    <Serializable()> _
    Public Class ReminderList
        Inherits CalvefenBusinessListBase(Of ReminderList, Reminder)

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Public Shared Function GetList() As ReminderList
            Return DataPortal.Fetch(Of ReminderList)()
        End Function

        Private Sub DataPortal_Fetch()

            Me.RaiseListChangedEvents = False

            Using _ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using _cmd = _ctx.Connection.CreateCommand
                    _cmd.CommandType = CommandType.Text
                    ' A row qualifies if it is assigned to no user (NULL) or to the current user,
                    ' is not complete, and is due no later than the cutoff.
                    _cmd.CommandText = String.Format("SELECT * FROM {0} WHERE ({1} IS NULL OR {1} = @UserId) AND {2} <= @ProcessingDate AND {3} = @IsComplete", "[cm].[ReminderExpanded]", "UserId", "DueDate", "IsComplete")
                    _cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    ' The cutoff is the end of the system date's day: one day later minus one
                    ' second. A system date at midnight therefore gives 23:59:59 of that same day,
                    ' so reminders due at any time that day are included.
                    _cmd.Parameters.AddWithValue("@ProcessingDate", UserDefaultManager.GetManager.CM.SystemDate.AddDays(1).AddSeconds(-1))
                    _cmd.Parameters.AddWithValue("@IsComplete", 0)
                    Using _dr As New ExtendedSafeDataReader(_cmd.ExecuteReader)

                        While _dr.Read
                            ' Rows whose type fails the access check are skipped without raising
                            ' an error.
                            If Reminder.CanAccess(_dr.GetEnum(Of ReminderType)("ReminderTypeId")) Then
                                Me.Add(Reminder.GetObject(_dr))
                            End If
                        End While

                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True

        End Sub


        ''' <summary>
        ''' TransactionScope makes the deletes and the child updates commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Update()

            Using _context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Deletion uses only each removed item's Id and Type. Clearing DeletedList
                ' afterwards keeps a later save from issuing the same deletes again.
                For Each _deleted As Reminder In DeletedList
                    Reminder.DeleteObject(_deleted.Id, _deleted.Type)
                Next
                DeletedList.Clear()

                For Each _reminder As Reminder In Me
                    ' UpdateChild lets the data portal choose insert, update or no action from
                    ' each child's own new and dirty state.
                    DataPortal.UpdateChild(_reminder)
                Next

            End Using

        End Sub

#End Region


    End Class

End Namespace
