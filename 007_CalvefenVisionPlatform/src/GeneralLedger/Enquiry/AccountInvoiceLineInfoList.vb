' Loads an account's invoice and credit lines for a date range into a read-only CSLA list. Callers
' go through GetList, which hands AccountTransactionViewCriteria to the data portal; the portal
' invokes DataPortal_Fetch, which calls the stored procedure with the account Id and both dates
' and wraps each row as an AccountInvoiceLineInfo.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Enquiry

  <Serializable()> _
  Public Class AccountInvoiceLineInfoList
    Inherits CalvefenReadOnlyListBase(Of AccountInvoiceLineInfoList, AccountInvoiceLineInfo)

    Private Sub New()
      ' must have factory methods
    End Sub

    Friend Shared Function GetList(ByVal AccountId As Integer,
                                   ByVal StartDate As Date,
                                   ByVal EndDate As Date) As AccountInvoiceLineInfoList
      Return DataPortal.Fetch(Of AccountInvoiceLineInfoList)(New AccountTransactionViewCriteria(AccountId, StartDate, EndDate))
    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As AccountTransactionViewCriteria)

      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False

      ' The nested Using blocks dispose the reader, command and connection manager in reverse
      ' order, even when a row fails to load.
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[gl].[getAccountInvoiceCreditHistoryLines]"
            .Parameters.AddWithValue("@AccountId", criteria.accountId)
            .Parameters.AddWithValue("@StartDate", criteria.StartDate)
            .Parameters.AddWithValue("@EndDate", criteria.EndDate)

            Using edr As New ExtendedSafeDataReader(.ExecuteReader)
              ' An empty result leaves the list empty rather than Nothing.
              While edr.Read()
                Me.Add(AccountInvoiceLineInfo.GetObject(edr))
              End While
            End Using
          End With
        End Using
      End Using

      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End Sub

  End Class

End Namespace
