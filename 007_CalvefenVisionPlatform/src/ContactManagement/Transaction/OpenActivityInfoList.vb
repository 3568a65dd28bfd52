' Fetches the current user's open activities as a read-only list of ActivityInfo rows from the
' [crm].[getActivityInfo] stored procedure. The parameterless fetch delegates to the criteria
' fetch with no date. A supplied date is passed on as the last retrieval date.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement.Transaction

    Public NotInheritable Class OpenActivityInfoList
        Inherits CalvefenReadOnlyListBase(Of OpenActivityInfoList, ActivityInfo)

#Region " Factory Methods "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access - Fetch/Save "

        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of OpenActivityInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of OpenActivityInfoList, Date?))

            ' The list is read-only outside of loading, so it is unlocked for the Add calls and
            ' relocked afterwards, with list-changed events suppressed for the same span.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getActivityInfo]"
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    ' The user id comes from the current principal, with the user-list flag sent
                    ' as False.
                    cmd.Parameters.AddWithValue("@IsUserList", False)
                    ' @LastRetrievalDate is added only when a date was given; the parameterless
                    ' fetch never adds it.
                    If (criteria.Value.HasValue()) Then
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While sdr.Read()
                            Me.Add(ActivityInfo.GetObject(sdr))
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
