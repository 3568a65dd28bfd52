' Loads the action history of one case file through the [crm].[getCaseFileActions] stored
' procedure and turns each row into a CaseFileActions entry. A header is placed on the first row
' of each burst of changes. A row starts a new burst when its LinkedDate is more than 60 seconds
' away from the date of the last row that got a header. The list is writable only while the fetch
' runs.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement.Transaction

    <Serializable()> _
    Public Class CaseFileActionsList
        Inherits CalvefenReadOnlyListBase(Of CaseFileActionsList, CaseFileActions)

#Region " Properties "

        ''' <summary>
        ''' Date of the last row given a header. It starts as Nothing, which is DateTime.MinValue,
        ''' so the first row always differs by far more than 60 seconds and gets a header.
        ''' </summary>
        Dim CompareDate As DateTime = Nothing

#End Region

#Region " Shared Functions "

        Private Sub New()

        End Sub

        Friend Shared Function GetList(ByVal CaseFileId As Integer) As CaseFileActionsList
            Return Csla.DataPortal.FetchChild(Of CaseFileActionsList)(CaseFileId)
        End Function

        ''' <summary>
        ''' Although this is an instance method, the data portal returns a separate new list; this
        ''' instance is not filled.
        ''' </summary>
        Public Function GetActionList(ByVal CaseFileId As Integer, _
                                      ByVal Order As CaseFileActionsOrder) As CaseFileActionsList
            Return Csla.DataPortal.FetchChild(Of CaseFileActionsList)(CaseFileId, Order)
        End Function

#End Region

#Region " DataAccess Methods "

        Private Overloads Sub Child_Fetch(ByVal CaseFileId As Integer)

            ' Without an explicit order, ascending is used.
            CommonFetch(CaseFileId, CaseFileActionsOrder.Ascending)

        End Sub

        Private Overloads Sub Child_Fetch(ByVal CaseFileId As Integer, ByVal Order As CaseFileActionsOrder)

            CommonFetch(CaseFileId, Order)

        End Sub

        Private Sub CommonFetch(ByVal CaseFileId As Integer, ByVal Order As CaseFileActionsOrder)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                       Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getCaseFileActions]"
                    cmd.Parameters.AddWithValue("@CaseFileId", CaseFileId)
                    ' The current user's id is sent along with the case file id, so the procedure
                    ' receives who is asking.
                    cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@Order", Order)

                    Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                        While edr.Read

                            ' Example: rows at 10:00:00, 10:00:40 and 10:01:30 get headers on the
                            ' first and third rows, since 40 seconds is at most 60 and 90 seconds
                            ' is over 60. Each row is compared with the burst start, not with the
                            ' previous row. The absolute difference keeps this working for
                            ' descending order too.
                            If Math.Abs((edr.GetDateTime("LinkedDate") - CompareDate).TotalSeconds) > 60 Then
                                CompareDate = edr.GetDateTime("LinkedDate")
                                Me.Add(CaseFileActions.GetObject(edr, True))
                            Else
                                Me.Add(CaseFileActions.GetObject(edr, False))
                            End If

                        End While

                    End Using

                End Using

            End Using

            ' Relocks the list and restores events once every row has been added and the
            ' connection released.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
