' Loads the per-period balance rows for one account and financial year from the
' gl.getAccountFinancial procedure. It exposes them as a read-only list of BalanceInfo children,
' fetched through the CSLA child data portal.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Enquiry

<Serializable()> _
Public Class BalanceInfoList
    Inherits CalvefenReadOnlyListBase(Of BalanceInfoList, BalanceInfo)

#Region " Factory Methods "

    Private Sub New()
        'Required By Csla
    End Sub

    Friend Shared Function GetList(accountId As Int32, yearId As Int32) As BalanceInfoList
        Return DataPortal.FetchChild(Of BalanceInfoList)(accountId, yearId)
    End Function

    Private Sub Child_Fetch(accountId As Int32, yearId As Int32)

        ' The list is opened for writing and its change notifications are muted so that each Add
        ' is allowed and raises no ListChanged event. Both settings are restored after the reader
        ' is drained.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[gl].[getAccountFinancial]"

                cmd.Parameters.AddWithValue("@AccountId", accountId)


                cmd.Parameters.AddWithValue("@YearId", yearId)

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Rows are added in the order the procedure returns them, and a result with no
                    ' rows gives an empty list.
                    While edr.Read
                        Add(BalanceInfo.GetObject(edr))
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
