' Builds a read-only list of SalesStageLookupInfo by querying the SalesStage table directly with
' command text instead of a stored procedure. A date criteria narrows the query to rows modified
' on or after that date, and no criteria returns every row. The list is unlocked with events muted
' while rows are added, then locked again.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace ContactManagement
  <Serializable()>
  Public NotInheritable Class SalesStageLookupInfoList : Inherits CalvefenReadOnlyListBase(Of SalesStageLookupInfoList, SalesStageLookupInfo)


#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub

    Private Sub DataPortal_Fetch()

      DataPortal_Fetch(New SingleCriteria(Of SalesStageLookupInfoList, Date?)(Nothing))

    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesStageLookupInfoList, Date?))

      MyBase.IsReadOnly = False
      RaiseListChangedEvents = False


      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = cm.Connection.CreateCommand

          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0}", "[crm].[SalesStage]")

          ' With a value, the text becomes SELECT * FROM [crm].[SalesStage] WHERE LastModifiedOn
          ' >= @LastRetrievalDate, so rows changed exactly at that moment are included.
          If criteria.Value.HasValue Then

            cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

          End If

          Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)

            While edr.Read

              Me.Add(SalesStageLookupInfo.GetObject(edr))

            End While

          End Using
        End Using
      End Using

      MyBase.IsReadOnly = True
      RaiseListChangedEvents = True


    End Sub

#End Region

  End Class

End Namespace
