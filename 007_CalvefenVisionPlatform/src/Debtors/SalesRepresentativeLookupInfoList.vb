' Loads a read-only list of sales representative lookup entries, each with only id, code, name and
' active flag. The parameterless fetch loads all representatives. A date limits the rows to those
' whose LastModifiedOn is on or after that date, so changed rows can be fetched on their own. The
' list carries a CacheRepository instance that it exposes through the overridden CacheProperities.
Imports Csla.Data
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors
  <Serializable()> _
  Public NotInheritable Class SalesRepresentativeLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesRepresentativeLookupInfoList, SalesRepresentativeLookupInfo)

#Region " Properties "
    ''' <summary>
    ''' Each list instance creates its own repository, with the key "SalesRepresentative" as the
    ''' first argument.
    ''' </summary>
    Private _CacheProperties As New Cache.CacheRepository("SalesRepresentative", Nothing)
    Friend Overrides ReadOnly Property CacheProperities As Cache.CacheRepository
      Get
        Return _CacheProperties
      End Get
    End Property
#End Region

#Region " Constructors "

    Private Sub New()
      ' prevent direct creation
    End Sub

#End Region

#Region " Common Fetch "

    Private Sub DataPortal_Fetch()
      DataPortal_Fetch(New SingleCriteria(Of SalesRepresentativeLookupInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesRepresentativeLookupInfoList, Date?))
      ' The list has to be writable while Add runs, and events stay off so binding is not notified
      ' once for each row.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = Ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} ", _
                                          "SalesRepresentativeId", "Code", "Name", "IsActive", "[dr].[SalesRepresentative]")

          ' A Nothing date leaves out the WHERE clause, so every representative is loaded.
          If criteria.Value.HasValue Then
            cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using SDR As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While SDR.Read
              ' Each row becomes a SalesRepresentativeLookupInfo through its Child_Fetch.
              Add(SalesRepresentativeLookupInfo.GetObject(SDR))

            End While
          End Using
        End Using
      End Using

      ' The list is locked again and binding notifications come back once the reader is closed.
      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class
End Namespace
