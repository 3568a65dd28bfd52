' Loads a read-only list of sales representative summaries. The parameterless fetch passes a
' Nothing date, which loads every representative. A date limits the rows to those whose
' LastModifiedOn is on or after that date. While rows are added, the list is unlocked and
' list-change events are turned off; both are restored after the reader closes.
Imports Csla.Data
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors

  <Serializable()> _
  Public NotInheritable Class SalesRepresentativeInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesRepresentativeInfoList, SalesRepresentativeInfo)

#Region " Constructors "

    Private Sub New()
      ' prevent direct creation

    End Sub

#End Region

#Region " Common Fetch "

    Private Sub DataPortal_Fetch()
      DataPortal_Fetch(New SingleCriteria(Of SalesRepresentativeInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesRepresentativeInfoList, Date?))
      ' The list has to be writable while Add runs, and events are held back so bound controls are
      ' not notified once for each row.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = Ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5}, {6} FROM {7} ", _
                                          "SalesRepresentativeId", "Code", "Name", "Telephone1", "Email", "CommissionMethodId", "IsActive", "[dr].[SalesRepresentative]")

          ' For a date criterion, the text becomes "... FROM [dr].[SalesRepresentative]  WHERE
          ' LastModifiedOn >= @LastRetrievalDate".
          If criteria.Value.HasValue Then
            cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using SDR As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While SDR.Read
              ' Each row is turned into a SalesRepresentativeInfo by its Child_Fetch, which reads
              ' the current record only.
              Add(SalesRepresentativeInfo.GetObject(SDR))

            End While
          End Using
        End Using
      End Using

      ' The list is locked again and binding notifications come back once loading is done.
      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
