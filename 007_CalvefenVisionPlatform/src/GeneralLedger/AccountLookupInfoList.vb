' Fetches account lookup entries from the platform database with a stored procedure and holds them
' as a read-only list whose cache entry is named "Account" with two related names. The
' parameterless fetch passes a null date to the criteria fetch. That fetch unlocks the list and
' silences change events, adds one entry per row, then locks it again.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger

  <Serializable>
  Public NotInheritable Class AccountLookupInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of AccountLookupInfoList, AccountLookupInfo)

#Region " Caching "

    ''' <summary>
    ''' Set only by the private constructor and returned by CacheProperities.
    ''' </summary>
    Private _CacheProperties As CacheRepository

    Friend Overrides ReadOnly Property CacheProperities As CacheRepository
      Get
        Return Me._CacheProperties
      End Get
    End Property

    Protected Overrides ReadOnly Property UseCachedDictionary As Boolean
      Get

        Return True

      End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()

      ' prevent direct creation

      Me._CacheProperties = New CacheRepository("Account",
                                                New List(Of String) From {"AccountSegment",
                                                                          "AccountSettings"})
    End Sub

#End Region

#Region " Data Access "

    ''' <summary> Get Data </summary>
    Private Sub DataPortal_Fetch()

      ' A null date means no @LastRetrievalDate parameter is sent.
      Me.DataPortal_Fetch(New Csla.SingleCriteria(Of AccountLookupInfoList, Date?)(Nothing))

    End Sub

    Private Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of AccountLookupInfoList, Date?))

      ' The list is read-only between fetches, so it must be unlocked before Add; events stay off
      ' so each Add raises none.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cm = cn.Connection.CreateCommand()

          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[gl].[getAccountLookupInfo]"

          If criteria.Value.HasValue Then
            cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          ' only return account information.
          Using r As New ExtendedSafeDataReader(cm.ExecuteReader)
            While r.Read()

              Me.Add(AccountLookupInfo.GetObject(r))

            End While
          End Using

        End Using

      End Using

      ' Restores both flags once every row is added.
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
