' Builds the read-only list of saved transaction lines for one account and date range. It runs the
' gl.getAccountSavedTransactionLines stored procedure and turns each returned row into an
' AccountSavedTransactionLineInfo.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Custom.Attributes
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Attributes

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' The Account Transaction History List
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AccountSavedTransactionLineInfoList : Inherits CalvefenReadOnlyListBase(Of AccountSavedTransactionLineInfoList, AccountSavedTransactionLineInfo)

#Region " Constructor "

        Private Sub New()

        End Sub

#End Region

#Region " Business Logic "

#End Region

#Region " Data Access Portal "

        ''' <summary>
        ''' Entry point used by AccountSavedTransactionHistory.LineList; the data portal routes the
        ''' criteria to DataPortal_Fetch.
        ''' </summary>
        Friend Shared Function GetList(ByVal AccountId As Integer, ByVal startDate As Date, ByVal endDate As Date) As AccountSavedTransactionLineInfoList
            Return DataPortal.Fetch(Of AccountSavedTransactionLineInfoList)(New AccountTransactionViewCriteria(AccountId, startDate, endDate))
        End Function

        Private Overloads Sub DataPortal_Fetch(criteria As AccountTransactionViewCriteria)
            ' The list is unlocked and change notifications are muted while rows are added; both
            ' are restored at the end so callers receive a locked list.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' The connection, command and reader are each disposed by their Using block when the
            ' fetch ends.
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[getAccountSavedTransactionLines]"

                    cmd.Parameters.AddWithValue("@AccountId", criteria.accountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' One item is added per row, in the order the procedure returns them; an empty
                    ' result leaves the list empty.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(AccountSavedTransactionLineInfo.GetObject(edr))
                        End While
                    End Using
                End Using

            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
