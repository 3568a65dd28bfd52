' Read-only list of sales processes loaded in one pass from a stored procedure, with each row
' built by the SalesProcessInfo child factory; an optional date criterion is passed on to the
' procedure.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace ContactManagement

  <Serializable()>
  Public NotInheritable Class SalesProcessInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesProcessInfoList, SalesProcessInfo)

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub


#End Region

#Region " Data Access "

    ' NOTE: DataPortal_Fetch() is private/scope to this ClassType,  no sub-classing and 
    ' is called by the CSLA framework through the DataPortal
    Private Sub DataPortal_Fetch()
      ' The criteria value is Nothing, so HasValue is false below and the procedure runs with no
      ' date parameter.
      DataPortal_Fetch(New SingleCriteria(Of SalesProcessInfoList, Nullable(Of DateTime))(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesProcessInfoList, Nullable(Of DateTime)))
      ' Add works only while IsReadOnly is off, and list-changed events are muted so that loading
      ' raises none per row; both settings are restored after the reader closes.
      MyBase.IsReadOnly = False
      MyBase.RaiseListChangedEvents = False
      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[getSalesProcessInfo]"
          If criteria.Value.HasValue Then cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

            While dr.Read
              Me.Add(SalesProcessInfo.GetObject(dr))
            End While

          End Using
        End Using
      End Using

      MyBase.IsReadOnly = True
      MyBase.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
